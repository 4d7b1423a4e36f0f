' Prints a clsLabel by building a ctlLayout print image for each of up to three print slots (0
' front, 1 back, 2 title) and drawing their fields onto a Graphics. There are three routes: a
' PrintDocument page event, a raw GDI printer device context for CMM drivers, or clsPrinterCmm for
' CMM direct output. It also saves and loads the clsLabelPrintInfo settings as XML,
' gzip-compressed when the file type calls for it. DoPrint checks the printer settings, fills
' mfaces with the slots to print and then picks a route. MakeImage builds the layouts and per-slot
' pixel offsets that DrawFields later applies. mface_index is shared by the page callbacks: it
' walks through mfaces so that each page event draws one face, and face_convert turns each slot
' into a label face index.
Namespace Luna
Partial Public Class clsLabelPrint : Implements IDisposable
    ''' <summary>
    ''' Holds the label, its PrintDocument and every print setting. Dispose disposes it; the Info
    ''' setter and LoadAll replace it as a whole.
    ''' </summary>
    Private mprint_info As New clsLabelPrintInfo

    ''' <summary>
    ''' Empty means print_page keeps the Graphics' default page unit. It holds the device resolution
    ''' only when the driver reports a Custom resolution, because the images were then built at that
    ''' resolution.
    ''' </summary>
    Private mprint_raw_dpi As SizeF = SizeF.Empty
    ''' <summary>
    ''' Printable area in millimetres, passed to MakeImage, which aligns each face inside it.
    ''' </summary>
    Private mprint_area As RectangleF

    ''' <summary>
    ''' Print slots in page order: {0} front only, {0, 1} front then back, {2} title only.
    ''' </summary>
    Private mfaces() As Integer
    ''' <summary>
    ''' Position in mfaces for the next page event. It wraps back to 0 after the last face, and the
    ''' page handlers read that as the end of one label.
    ''' </summary>
    Private mface_index As Integer
    ''' <summary>
    ''' Optional face numbers for slots 0 and 1 that replace PrinterInfo.LabelFace in face_convert.
    ''' Nothing means the configured faces are used.
    ''' </summary>
    Private mface_import() As Integer = Nothing
    ''' <summary>
    ''' Filled per slot by MakeImage, in pixels at the resolution given to it. DrawFields translates
    ''' the Graphics by the entry of the slot it draws.
    ''' </summary>
    Private moffset() As Point 'マージン、ページ中の配置位置、ただし面の回転は未実施

    ''' <summary>
    ''' One ctlLayout per slot 0 to 2. Slots without a valid face stay Nothing; Dispose disposes
    ''' each entry that is not Nothing.
    ''' </summary>
    Private mlayout() As ctlLayout = Nothing

#Region "dispose"
    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    ''' <summary>
    ''' Managed members are released only when disposing is True and this is the first call. The
    ''' flag is set in every case, so any later call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not mlayout Is Nothing Then
                    For Each lay In mlayout
                        If Not lay Is Nothing Then lay.Dispose()
                    Next
                    mlayout = Nothing
                End If
                If Not mprint_info Is Nothing Then
                    mprint_info.Dispose()
                    mprint_info = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub


    ''' <summary>
    ''' Runs the managed cleanup, then tells the garbage collector no finalizer run is needed.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' The getter returns the label held in the info object. The setter stores value.Duplicate
    ''' rather than the caller's instance, so it throws when value is Nothing.
    ''' </summary>
    Public Property Label As clsLabel
        Get
            Return (mprint_info.Label)
        End Get
        Set(value As clsLabel)
            mprint_info.Label = value.Duplicate
        End Set
    End Property
    ''' <summary>
    ''' Replacing the info object does not dispose the previous one; the caller keeps responsibility
    ''' for it.
    ''' </summary>
    Public Property Info As clsLabelPrintInfo
        Get
            Return (mprint_info)
        End Get
        Set(value As clsLabelPrintInfo)
            mprint_info = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the array itself, so callers see later MakeImage results through it. It is Nothing
    ''' until MakeImage has run once with a document and label.
    ''' </summary>
    Public Function Offset() As Point()
        Return (moffset)
    End Function
    ''' <summary>
    ''' Returns how many slots got a valid face; the result is 0 when no document or label is set.
    ''' For each slot it builds a print image at dpi and works out where the face sits inside area.
    ''' It aligns the face by the configured LabelAlignment, then adds the user X/Y offsets, all
    ''' converted from millimetres to pixels by MmToPixel.
    ''' </summary>
    Public Function MakeImage(ByVal dpi As SizeF, ByVal area As RectangleF) As Integer
        Dim cnt As Integer = 0

        If mprint_info.Document Is Nothing OrElse mprint_info.Label Is Nothing Then Return (cnt)

        ' On CMM printers every head colour is forced to black before any layout image is built.
        If mprint_info.Label.PrinterInfo.IsCmm Then
            For Each head In mprint_info.Label.PrinterInfo.HeadInfo
                head.HeadColor = Color.Black
            Next
        End If
        '印刷毎のレイアウトを作成。
        ReDim mlayout(2)
        ' Both arrays are recreated with three slots on each call, and slots whose face is invalid
        ' stay empty. Layouts from an earlier call are not disposed here.
        ReDim moffset(2)
        For f As Integer = 0 To 2
            ' -1 means this slot is skipped: mlayout(f) stays Nothing and moffset(f) stays the
            ' default point.
            Dim face As Integer = face_convert(f)
            'レイアウトのイメージ作成
            If face >= 0 Then
                Dim one As ctlLayout
                one = New ctlLayout(mprint_info.Label, face, dpi)
                With one
                    ' The rendering quality settings must be copied before LayoutMakePrintImage,
                    ' because that call renders the image with them.
                    .Info.SmoothingMode = mprint_info.PrinterInfo.SmoothingMode
                    .Info.TextRenderingHint = mprint_info.PrinterInfo.TextRenderingHint

                    ' The argument decides whether the label's background image goes into the
                    ' print image.
                    .LayoutMakePrintImage(mprint_info.PrinterInfo.LabelBgImageVisible)
                End With
                mlayout(f) = one
                'パターンの設置位置(通紙方向の位置およびマージンを含む)
                Dim psz As SizeF = mprint_info.Label.Label(face).Size
                ' Starts at 0,0, so Top alignment keeps Y at 0 and Left alignment keeps X at 0.
                Dim rc As Point = Point.Empty
                Select Case mprint_info.PrinterInfo.LabelAlignment
                    Case clsLayoutFormat.enAlignment.LeftCenter, clsLayoutFormat.enAlignment.CenterCenter, clsLayoutFormat.enAlignment.RightCenter
                        ' Vertical centring: with an area 100 mm tall and a face 60 mm tall, Y is
                        ' the pixel value of 20 mm.
                        rc.Y = clsPrinter.MmToPixel(dpi.Height, (area.Height - psz.Height) / 2)
                    Case clsLayoutFormat.enAlignment.LeftBottom, clsLayoutFormat.enAlignment.CenterBottom, clsLayoutFormat.enAlignment.RightBottom
                        ' Bottom alignment puts the face's lower edge on the area's lower edge,
                        ' for example 40 mm down for a 100 mm area and a 60 mm face.
                        rc.Y = clsPrinter.MmToPixel(dpi.Height, area.Height - psz.Height)
                    Case clsLayoutFormat.enAlignment.LeftTop, clsLayoutFormat.enAlignment.CenterTop, clsLayoutFormat.enAlignment.RightTop
                    ' Top alignment: Y stays 0.
                    Case clsLayoutFormat.enAlignment.No
                        ' With no alignment the printable area's top margin is subtracted, so the
                        ' face is placed from the paper's top edge instead of from the printable
                        ' area's.
                        rc.Y = clsPrinter.MmToPixel(dpi.Height, -area.Y)
                End Select
                ' The user offset is added after alignment, whatever the alignment is.
                rc.Y += clsPrinter.MmToPixel(dpi.Height, mprint_info.PrinterInfo.LabelOffsetY)
                Select Case mprint_info.PrinterInfo.LabelAlignment
                    Case clsLayoutFormat.enAlignment.CenterTop, clsLayoutFormat.enAlignment.CenterCenter, clsLayoutFormat.enAlignment.CenterBottom
                        ' Horizontal centring: an area 210 mm wide and a face 90 mm wide give X as
                        ' the pixel value of 60 mm.
                        rc.X = clsPrinter.MmToPixel(dpi.Width, (area.Width - psz.Width) / 2)
                    Case clsLayoutFormat.enAlignment.RightTop, clsLayoutFormat.enAlignment.RightCenter, clsLayoutFormat.enAlignment.RightBottom
                        ' Right alignment uses the full difference, 120 mm in the example above.
                        rc.X = clsPrinter.MmToPixel(dpi.Width, area.Width - psz.Width)
                    ' Left alignment: X stays 0.
                    Case clsLayoutFormat.enAlignment.LeftTop, clsLayoutFormat.enAlignment.LeftCenter, clsLayoutFormat.enAlignment.LeftBottom
                    Case clsLayoutFormat.enAlignment.No
                        ' X is still 0 here, so this places the face from the paper's left edge,
                        ' cancelling the printable-area margin.
                        rc.X += clsPrinter.MmToPixel(dpi.Width, -area.X)
                End Select
                rc.X += clsPrinter.MmToPixel(dpi.Width, mprint_info.PrinterInfo.LabelOffsetX)
                ' The offset is stored by slot index, not by face index, because DrawFields looks
                ' it up by slot.
                moffset(f) = rc

                ' Only slots with a valid face are counted; callers treat 0 as "nothing to print".
                cnt += 1
            End If
        Next
        Return (cnt)
    End Function

    ''' <summary>
    ''' Draws one slot's face. fidx is the slot and hidx is the printer head of the current page,
    ''' which only CMM VP printers use. MakeImage must already have run, so that moffset holds an
    ''' entry for fidx. The method saves the Graphics state, moves the origin to the slot offset,
    ''' clears with the face background colour, and then walks the visible layers and printable
    ''' fields in order. A field with no Bitmap draws itself through the translated Graphics. A
    ''' field with a Bitmap is copied with GDI StretchDIBits, which ignores the Graphics transform,
    ''' so the offset is added by hand.
    ''' </summary>
    Public Sub DrawFields(ByVal g As Graphics, ByVal fidx As Integer, ByVal hidx As Integer)
        Dim face As Integer = face_convert(fidx)
        If face >= 0 Then
            Dim graph_save As Drawing2D.GraphicsState = g.Save()
            Dim bgcolor As Color = mprint_info.Label.Label(face).BackColor
            g.TranslateTransform(moffset(fidx).X, moffset(fidx).Y)
            ' Clear ignores the translation and fills the whole clip area of the page with the
            ' face's background colour.
            g.Clear(bgcolor)

            ' A header for a 32-bit uncompressed DIB. Width and height are filled in for each
            ' bitmap inside the loop.
            Dim bmi As New GDI.BITMAPINFO
            bmi.bmiHeader.biSize = Runtime.InteropServices.Marshal.SizeOf(GetType(GDI.BITMAPINFOHEADER))
            bmi.bmiHeader.biPlanes = 1
            bmi.bmiHeader.biBitCount = 32
            bmi.bmiHeader.biCompression = GDI.BI_RGB
            bmi.bmiHeader.biSizeImage = 0
            bmi.bmiHeader.biXPelsperMeter = 0
            bmi.bmiHeader.biYPelsPerMeter = 0
            bmi.bmiHeader.biClrUsed = 0
            bmi.bmiHeader.biClrImportant = 0

            For Each lay As clsLayout In mprint_info.Label.Label(face).Layers
                If lay.Visible Then
                    For Each fld As clsLayoutField In lay.Fields
                        With fld
                            If .Print Then
                                Dim ok As Boolean = False
                                ' On CMM VP printers a field is drawn only on the page of its
                                ' assigned head; on other printers every printable field is drawn.
                                If mprint_info.Label.PrinterInfo.IsCmmVP Then
                                    ok = cmm_head_match(.PrintHead, fidx, hidx)
                                Else
                                    ok = True
                                End If
                                If ok Then

                                    If .Bitmap Is Nothing Then
                                        .Draw(lay, g, Nothing)
                                    Else
                                        Dim brc As New Rectangle(0, 0, .Bitmap.Width, .Bitmap.Height)
                                        ' Locking as 32bppArgb matches biBitCount 32, so
                                        ' StretchDIBits can read the pixels straight from Scan0.
                                        Dim bdat As Drawing.Imaging.BitmapData = .Bitmap.LockBits(brc, Drawing.Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
                                        bmi.bmiHeader.biWidth = bdat.Width
                                        ' A negative height marks a top-down DIB, which matches
                                        ' locked bitmap data whose first row starts at Scan0.
                                        bmi.bmiHeader.biHeight = -bdat.Height

                                        Dim rcfld As Rectangle = .AreaOutside
                                        ' While the HDC is held the Graphics must not be used. GDI
                                        ' coordinates also skip TranslateTransform, so the slot
                                        ' offset is added to the field position on the next lines.
                                        Dim dc As IntPtr = g.GetHdc
                                        Dim offset As New Point(rcfld.X, rcfld.Y)
                                        offset.Offset(moffset(fidx))

                                        ' The field's outside rectangle is the target, so the
                                        ' bitmap is stretched to the field size. SRCAND combines
                                        ' source and page by bitwise AND: white source pixels
                                        ' leave what is already drawn, and darker pixels darken
                                        ' it.
                                        GDI.StretchDIBits(dc, offset.X, offset.Y, rcfld.Width, rcfld.Height, 0, 0, bdat.Width, bdat.Height, bdat.Scan0, bmi, GDI.DIB_RGB_COLORS, GDI.ROP.SRCAND)

                                        ' The HDC is released before the bits are unlocked, and
                                        ' both happen after every GDI call that uses them.
                                        g.ReleaseHdc(dc)
                                        .Bitmap.UnlockBits(bdat)
                                    End If
                                End If
                            End If
                        End With
                    Next
                End If
            Next
            ' Restoring removes the translation, so the caller's Graphics is unchanged for the
            ' next slot or page.
            g.Restore(graph_save)
        End If
    End Sub
    ''' <summary>
    ''' Turns a print slot into a face index of the label. Slots 0 and 1 take mface_import when it
    ''' is set; slot 2 always uses PrinterInfo.LabelFace(2). Any result outside 0 to
    ''' LabelFaceCount-1 becomes -1; for example, face 3 on a label with 2 faces gives -1.
    ''' </summary>
    Private Function face_convert(ByVal fidx As Integer) As Integer
        Dim face As Integer
        With mprint_info
            face = .PrinterInfo.LabelFace(fidx)
            Select Case fidx
                Case 0, 1 '表面、裏面のとき
                    If mface_import IsNot Nothing Then face = mface_import(fidx)
            End Select
            If face < 0 OrElse face >= .Label.LabelFaceCount Then face = -1
        End With
        Return (face)
    End Function
    ''' <summary>
    ''' Head numbers run across both sides: front heads are 0 to HeadCountFront-1, and back heads
    ''' follow on from HeadCountFront. fhead is a head number counted from 1 within its side.
    ''' HeadDefault, or a number above the side's head count, sends the field to that side's first
    ''' head. Example: with HeadCountFront 2, a back field with fhead 1 maps to head 2. A back slot
    ''' with HeadCountBack 0 leaves head at -1.
    ''' </summary>
    Private Function cmm_head_match(ByVal fhead As clsPrinterInfo.enPrinterHead, ByVal fidx As Integer, ByVal hidx As Integer) As Boolean
        Dim head As Integer = -1
        Select Case fidx
            Case 0, 2
                If fhead = clsPrinterInfo.enPrinterHead.HeadDefault Then
                    If hidx = 0 Then head = hidx
                Else
                    If fhead <= mprint_info.Label.PrinterInfo.HeadCountFront Then
                        head = fhead - 1
                    Else
                        If hidx = 0 Then head = hidx
                    End If
                End If
            Case 1, 3
                If mprint_info.Label.PrinterInfo.HeadCountBack > 0 Then
                    If fhead = clsPrinterInfo.enPrinterHead.HeadDefault Then
                        If hidx = mprint_info.Label.PrinterInfo.HeadCountFront Then head = hidx
                    Else
                        If fhead <= mprint_info.Label.PrinterInfo.HeadCountBack Then
                            head = (fhead + mprint_info.Label.PrinterInfo.HeadCountFront) - 1
                        Else
                            If hidx = mprint_info.Label.PrinterInfo.HeadCountFront Then
                                head = hidx
                            End If
                        End If
                    End If
                End If
        End Select
        ' True only when the field's head is the head of the page being drawn.
        Return (head = hidx)
    End Function

    'デバイスコンテキスト(Graphics)にイメージ描画して、印刷物の色選定を行う
    'DeviceContext生成の段階で色選定(vlay.DeviceColorSet())を行っているが、DCの破棄時に選色が元に戻るため。
    Public Function DoPrint(ByVal parent As Form, ByVal count As Integer, ByVal faceimport() As Integer, ByVal titlelabel As Boolean) As Boolean
        Dim devMode As IntPtr
        Dim success As Boolean = False
        Try
            ' A full collection before printing; any error from it is ignored.
            GC.Collect()
        Catch ex As Exception
        End Try
        Dim pdpi As SizeF


        ' The direct CMM route needs only the CMM printer model and output device names; the
        ' PrintDocument is not set up for it.
        If mprint_info.PrinterInfo.CmmDirect Then
            With mprint_info.PrinterInfo
                If .CmmPrinterName.Length = 0 OrElse .CmmDeviceName.Length = 0 Then
                    MsgBox(clsMessage.Text("プリンター機種および出力先を設定してください"), MsgBoxStyle.Critical)
                    Return (False)
                End If
            End With
        Else
            With mprint_info.Label.PrinterInfo
                If .PrinterName.Length = 0 OrElse .PrinterProperty.Length = 0 Then
                    MsgBox(clsMessage.Text("プリンターおよびプロパティを設定してください"), MsgBoxStyle.Critical)
                    Return (False)
                End If
            End With
            With mprint_info.Document
                ' The spooler document name combines the print comment and the copy count.
                .DocumentName = String.Format(clsMessage.Text("{0}({1}枚)"), mprint_info.PrintComment, count)
                With .PrinterSettings
                    .PrinterName = mprint_info.Label.PrinterInfo.PrinterName
                    ' Copies are left to the printer driver, so print_page draws only one set of
                    ' faces.
                    .Copies = count
                    ' A non-empty output file name sends the job to that file instead of the
                    ' printer.
                    If mprint_info.OutputFileName.Length > 0 Then
                        .PrintToFile = True
                        .PrintFileName = mprint_info.OutputFileName
                    Else
                        .PrintToFile = False
                    End If
                    ' Duplex is set to the driver default only when the printer supports duplex.
                    If .CanDuplex Then .Duplex = Printing.Duplex.Default
                End With
            End With
        End If

        devMode = IntPtr.Zero
        Try
            ' Stored before any face_convert call, because MakeImage and the checks below depend
            ' on it.
            mface_import = faceimport
            ' The back slot is added only when the configured back face is in range. That test
            ' reads PrinterInfo.LabelFace(1) directly, not mface_import.
            If titlelabel Then
                mfaces = New Integer() {2}
            ElseIf mprint_info.PrinterInfo.LabelFace(1) < 0 OrElse mprint_info.PrinterInfo.LabelFace(1) >= Label.LabelFaceCount Then
                mfaces = New Integer() {0}
            Else
                mfaces = New Integer() {0, 1}
            End If
            ' Resets the page cursor so the first page event draws the first face in mfaces.
            mface_index = 0

            ' The direct route returns here. Finally still runs, but devMode is still Zero, so
            ' nothing is removed or freed.
            If mprint_info.PrinterInfo.CmmDirect Then
                If print_cmm_direct(parent, count, titlelabel) = False Then Return (False)
                success = True
                Return True
            End If

            ' CMM printers reached through their Windows driver draw on a raw device context
            ' instead of going through the PrintDocument.
            If mprint_info.Label.PrinterInfo.IsCmm Then
                If Not print_cmm_driver(parent, count) Then Return (False)
                success = True
                Return (True)
            End If

            ' For non-CMM printers set_devmode also applies the stored device settings to the
            ' PrintDocument, so the page settings read next reflect them.
            devMode = set_devmode(parent)

            If devMode <> IntPtr.Zero Then
                With mprint_info.Document.DefaultPageSettings
                    ' PrintableArea comes in hundredths of an inch and is converted to millimetres
                    ' for MakeImage.
                    mprint_area = clsPrinter.InchToMm(.PrintableArea)
                    ' Mono の PageSettings は印刷可能領域を持たない(空)ので用紙全体とする
                    If mprint_area.IsEmpty Then mprint_area = clsPrinter.InchToMm(New RectangleF(0, 0, .PaperSize.Width, .PaperSize.Height))
                    With .PrinterResolution
                        ' Resolution kinds other than Custom carry no exact dpi. The image is then
                        ' built at 100 dpi, which matches the default hundredth-of-an-inch page
                        ' unit of the PrintPage Graphics.
                        If .Kind <> Printing.PrinterResolutionKind.Custom Then
                            pdpi = New SizeF(100, 100)
                            mprint_raw_dpi = SizeF.Empty
                        Else
                            ' A zero axis copies the other one; X 600 with Y 0 gives 600 by 600.
                            If .X = 0 Then
                                pdpi = New SizeF(.Y, .Y)
                            ElseIf .Y = 0 Then
                                pdpi = New SizeF(.X, .X)
                            Else
                                pdpi = New SizeF(.X, .Y)
                            End If
                            mprint_raw_dpi = pdpi
                        End If
                    End With
                End With
                ' The thrown message is shown by the Catch below.
                If MakeImage(pdpi, mprint_area) <= 0 Then Throw New Exception(clsMessage.Text("印刷面が無効です"))

                ' May throw if the user aborts in the label error dialog, which stops the job
                ' before the document is printed.
                popup_label_error(parent)

                ' The handler is attached only for this Print call and removed in Finally.
                AddHandler mprint_info.Document.PrintPage, AddressOf print_page

                mprint_info.Document.Print()

                success = True
            Else
                Throw New Exception(clsMessage.Text("プリンターの設定を復元できません"))
            End If
        Catch ex As Exception
            ' An exception with an empty message is dropped without a message box.
            If ex.Message.Length > 0 Then
                MsgBox(String.Format(clsMessage.Text("印刷できません - {0}"), ex.Message), MsgBoxStyle.Critical)
            End If
        Finally
            ' Removal is tied to devMode being set. RemoveHandler does nothing harmful when
            ' MakeImage or the error dialog threw before the handler was attached.
            If devMode <> IntPtr.Zero Then
                RemoveHandler mprint_info.Document.PrintPage, AddressOf print_page
                Runtime.InteropServices.Marshal.FreeHGlobal(devMode)
            End If
        End Try
        Return (success)
    End Function
    ''' <summary>
    ''' 1ページに1面(mfaces の順)を描く。部数はプリンター設定(Copies)で印刷される
    ''' </summary>
    Private Sub print_page(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs)
        ' 解像度が分かるときはその解像度でイメージを作成しているのでピクセル単位で描く
        If mprint_raw_dpi <> SizeF.Empty Then e.Graphics.PageUnit = GraphicsUnit.Pixel
        ' Each event draws the slot at the cursor with head 0.
        DrawFields(e.Graphics, mfaces(mface_index), 0)
        mface_index = (mface_index + 1) Mod mfaces.Length
        ' With mfaces {0, 1}, the first event draws the front and reports more pages, and the
        ' second draws the back; the cursor wraps to 0 and the job ends.
        e.HasMorePages = mface_index > 0
    End Sub
    'CMMドライバから直接の印刷
    Private Function print_cmm_driver(ByVal parent As Form, ByVal count As Integer) As Boolean
        ' Prints through a GDI printer DC created from the device settings, with the copy count
        ' written into them. VP printers get one page per head on each side, and each page draws
        ' only the fields matched to that head. For example, with HeadCount(0)=2, HeadCount(1)=1
        ' and mfaces {0}, pages 0 and 1 draw the front for heads 0 and 1, and page 2 is left blank
        ' because there is no back face. Other CMM printers get a single page showing the first
        ' face in mfaces.
        Dim devMode As IntPtr
        Dim dc As IntPtr
        Dim ret As Integer
        Dim docinfo As New GDI.DOCINFO
        Dim pdriver As String
        Dim success As Boolean = False

        docinfo = New GDI.DOCINFO
        pdriver = mprint_info.Document.PrinterSettings.PrinterName
        ' StartDoc needs cbSize set to the marshalled size of the structure.
        docinfo.cbSize = Runtime.InteropServices.Marshal.SizeOf(docinfo)
        docinfo.pDocName = String.Format(clsMessage.Text("{0}({1}枚)"), mprint_info.PrintComment, count)
        docinfo.pDataType = Nothing
        docinfo.pOutputFile = mprint_info.OutputFileName

        Try
            devMode = set_devmode(parent)

            If devMode = IntPtr.Zero Then Throw New Exception(clsMessage.Text("デバイスの設定を取得できません"))

            ' Writes count into dmCopies and replaces the dmFields mask with the Copies flag
            ' alone. CShort throws an overflow for counts above 32767.
            Dim dmFields As Integer = GDI.DEVMODE.DM.Copies
            Dim np As Integer = Runtime.InteropServices.Marshal.OffsetOf(GetType(GDI.DEVMODE), "dmCopies").ToInt32
            Runtime.InteropServices.Marshal.WriteInt16(devMode, np, CShort(count))
            np = Runtime.InteropServices.Marshal.OffsetOf(GetType(GDI.DEVMODE), "dmFields").ToInt32
            Runtime.InteropServices.Marshal.WriteInt32(devMode, np, dmFields)

            ' The printer name is used as both the driver name and the device name.
            dc = GDI.CreateDC(pdriver, pdriver, Nothing, devMode)
            If dc = IntPtr.Zero Then Throw New Exception(clsMessage.Text("デバイスを初期化できません"))

            ret = GDI.StartDoc(dc, docinfo)
            If ret <= 0 Then Throw New Exception(clsMessage.Text("印刷を開始できません"))

            ' ResetDC applies the changed device settings to the open DC; its return value is not
            ' checked.
            ret = GDI.ResetDC(dc, devMode)

            ' Resolution comes from dmYResolution and is used for both axes. Paper size is in
            ' tenths of a millimetre, so a dmPaperWidth of 2100 gives 210 mm.
            np = Runtime.InteropServices.Marshal.OffsetOf(GetType(GDI.DEVMODE), "dmYResolution").ToInt32
            Dim pdpi As Single = Runtime.InteropServices.Marshal.ReadInt16(devMode, np)
            np = Runtime.InteropServices.Marshal.OffsetOf(GetType(GDI.DEVMODE), "dmPaperWidth").ToInt32
            Dim pwid As Single = Runtime.InteropServices.Marshal.ReadInt16(devMode, np) / 10
            np = Runtime.InteropServices.Marshal.OffsetOf(GetType(GDI.DEVMODE), "dmPaperLength").ToInt32
            Dim phei As Single = Runtime.InteropServices.Marshal.ReadInt16(devMode, np) / 10

            Dim pda As New SizeF(pdpi, pdpi)
            ' The whole sheet is the alignment area here, because the DC route has no
            ' printable-area data.
            Dim ppaper As New RectangleF(PointF.Empty, New SizeF(pwid, phei))

            If MakeImage(pda, ppaper) <= 0 Then Throw New Exception(clsMessage.Text("印刷面が無効です"))

            popup_label_error(parent)

            If mprint_info.Label.PrinterInfo.IsCmmVP Then
                Dim pgcnt As Integer = 0
                For fi As Integer = 0 To 1
                    Dim face As Integer
                    ' A slot missing from mfaces, such as the back when only the front is printed,
                    ' becomes -1, so its pages are started and ended blank.
                    If fi < mfaces.Count Then
                        face = mfaces(fi)
                    Else
                        face = -1
                    End If
                    ' pgcnt runs across both sides, so it equals the global head number that
                    ' cmm_head_match compares against.
                    For hcnt As Integer = 0 To mprint_info.PrinterInfo.HeadCount(fi) - 1

                        ret = GDI.StartPage(dc)
                        If ret <= 0 Then Throw New Exception(String.Format(clsMessage.Text("ページを開始できません ({0})"), pgcnt))

                        If face >= 0 Then
                            ' A Graphics on the DC is created and disposed for each page, before
                            ' EndPage closes that page.
                            Using g As Graphics = Graphics.FromHdc(dc)
                                g.PageUnit = GraphicsUnit.Pixel
                                DrawFields(g, face, pgcnt)
                            End Using
                        End If

                        ret = GDI.EndPage(dc)
                        If ret <= 0 Then Throw New Exception(String.Format(clsMessage.Text("ページを終了できません ({0})"), pgcnt))

                        pgcnt += 1
                    Next
                Next
            Else
                ret = GDI.StartPage(dc)
                If ret <= 0 Then Throw New Exception(clsMessage.Text("ページを開始できません"))

                Using g As Graphics = Graphics.FromHdc(dc)
                    g.PageUnit = GraphicsUnit.Pixel
                    DrawFields(g, mfaces(0), 0)
                End Using

                ret = GDI.EndPage(dc)
                If ret <= 0 Then Throw New Exception(clsMessage.Text("ページを終了できません"))
            End If

            ret = GDI.EndDoc(dc)
            If ret <= 0 Then Throw New Exception(clsMessage.Text("印刷を完了できません"))

            success = True
        Catch ex As Exception
            ' Cancels the spooled job, then rethrows only the message, which DoPrint shows.
            GDI.AbortDoc(dc)
            Throw New Exception(ex.Message)
        Finally
            ' The device settings block and the DC are freed whether printing succeeded or not.
            If devMode <> IntPtr.Zero Then Runtime.InteropServices.Marshal.FreeHGlobal(devMode)
            GDI.DeleteDC(dc)
        End Try

        Return (success)
    End Function
    ''' <summary>
    ''' Returns a global memory block of device settings that the caller must free with FreeHGlobal,
    ''' or Zero when any step fails, since every exception is swallowed. If stored settings bytes
    ''' exist, CMM printers get a block from GetDevMode() overwritten with those bytes. Other
    ''' printers apply the bytes to the PrintDocument and take a fresh handle from GetHdevmode.
    ''' Without stored bytes, the result is taken from GetDevMode() only after the parent-window
    ''' GetDevMode call succeeds.
    ''' </summary>
    Private Function set_devmode(ByVal parent As Form) As IntPtr
        Dim tdevmode As IntPtr = IntPtr.Zero  'デバイス設定(テンポラリ)
        Dim devmode As IntPtr = IntPtr.Zero   '印刷に使用するデバイス設定

        Try
            With mprint_info.Document
                ' The temporary block is sized by the stored bytes, or 0 when there are none.
                tdevmode = Runtime.InteropServices.Marshal.AllocHGlobal(If(mprint_info.Label.PrinterInfo.Devmode Is Nothing, 0, mprint_info.Label.PrinterInfo.Devmode.Length))
                If Not mprint_info.Label.PrinterInfo.Devmode Is Nothing Then
                    If mprint_info.PrinterInfo.IsCmm Then
                        devmode = mprint_info.Label.PrinterInfo.GetDevMode()
                        ' The stored bytes are copied over the block returned by GetDevMode().
                        Runtime.InteropServices.Marshal.Copy(mprint_info.Label.PrinterInfo.Devmode, 0, devmode, mprint_info.Label.PrinterInfo.Devmode.Length)
                    Else
                        Runtime.InteropServices.Marshal.Copy(mprint_info.Label.PrinterInfo.Devmode, 0, tdevmode, mprint_info.Label.PrinterInfo.Devmode.Length)
                        Try
                            ' Applied to both the printer settings and the default page settings,
                            ' so the paper and resolution that DoPrint reads follow the stored
                            ' settings.
                            .PrinterSettings.SetHdevmode(tdevmode)
                            .PrinterSettings.DefaultPageSettings.SetHdevmode(tdevmode)
                            ' GetHdevmode returns a new handle separate from tdevmode, which is
                            ' why the temporary block can be freed in Finally.
                            devmode = .PrinterSettings.GetHdevmode
                        Catch ex As NotImplementedException
                            ' Mono の PrinterSettings は DEVMODE を扱わない(設定は CUPS のオプションで渡る)
                            devmode = mprint_info.Label.PrinterInfo.GetDevMode()
                        End Try
                    End If
                Else
                    Dim devtemp As New GDI.DEVMODE
                    If mprint_info.Label.PrinterInfo.GetDevMode(parent.Handle, devtemp) Then
                        If mprint_info.PrinterInfo.IsCmm Then
                            devmode = mprint_info.Label.PrinterInfo.GetDevMode()
                        Else
                            devmode = mprint_info.Label.PrinterInfo.GetDevMode()
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
        Finally
            ' The temporary block is freed on every path; it is never returned.
            Runtime.InteropServices.Marshal.FreeHGlobal(tdevmode)
        End Try

        ' Mono は PPD の既定解像度をプリンターを最初に読んだ PrinterSettings にしか入れず、ほかの
        ' PageSettings は仮の Medium(標準の種類)のままなので、解像度は DEVMODE から渡す
        ' (Mono ではどの経路でも devmode は GetDevMode の DEVMODE)
        If devmode <> IntPtr.Zero AndAlso Type.GetType("Mono.Runtime") IsNot Nothing Then
            ' The returned block is read back as a DEVMODE structure to get the resolution.
            Dim dm As GDI.DEVMODE = CType(Runtime.InteropServices.Marshal.PtrToStructure(devmode, GetType(GDI.DEVMODE)), GDI.DEVMODE)
            ' A Custom kind makes DoPrint take the exact-dpi branch. dmYResolution fills both X
            ' and Y.
            mprint_info.Document.DefaultPageSettings.PrinterResolution = New Printing.PrinterResolution With {.Kind = Printing.PrinterResolutionKind.Custom, .X = dm.dmYResolution, .Y = dm.dmYResolution}
        End If
        Return (devmode)
    End Function

    ''' <summary>
    ''' Builds layouts at the printer's own resolution, rotating each face by its configured
    ''' direction, and then hands the label, the layouts and mfaces to clsPrinterCmm.PrintLabel. The
    ''' rotation changes the label in mprint_info in place. Slots 0 and 2 use Direction1 and slot 1
    ''' uses Direction2. Any direction other than Dir0 and Dir2 swaps width and height, so a 90 by
    ''' 50 face becomes 50 by 90; Dir2 keeps the size. moffset is not filled on this route.
    ''' </summary>
    Private Function print_cmm_direct(ByVal parent As Form, ByVal count As Integer, ByVal titlelabel As Boolean) As Boolean
        Dim success As Boolean = False
        With mprint_info

            Using cmm As New clsPrinterCmm(Me)
                With cmm
                    ' An invalid printer object throws its last error, and DoPrint's Catch shows
                    ' it.
                    If Not .IsValid Then Throw New Exception(.GetLastError)
                End With
                ReDim mlayout(2)
                ' Square dpi taken from the printer's single resolution value.
                Dim dpi As New SizeF(cmm.Resolution, cmm.Resolution)
                For f As Integer = 0 To 2
                    Dim face As Integer = face_convert(f)
                    If face >= 0 Then

                        Dim dir As clsPrinterInfo.enPrinterDirection = clsPrinterInfo.enPrinterDirection.Dir0
                        Select Case f
                            Case 0, 2
                                dir = .PrinterInfo.Direction1
                            Case 1
                                dir = .PrinterInfo.Direction2
                        End Select
                        If dir <> clsPrinterInfo.enPrinterDirection.Dir0 Then
                            Dim sz As SizeF
                            With .Label(face)
                                If dir <> clsPrinterInfo.enPrinterDirection.Dir2 Then
                                    .Size = New SizeF(.Size.Height, .Size.Width)
                                End If
                                sz = .Size
                                For Each lay As clsLayout In .Layers
                                    With lay
                                        ' Each layer is rotated against the face size after the
                                        ' swap.
                                        .RotateDirection(sz, dir)
                                    End With
                                Next
                            End With
                            ' The label-wide size follows the last rotated face.
                            .Label.LabelInfo.Size = sz
                        End If
                        Dim one As ctlLayout
                        one = New ctlLayout(.Label, face, dpi)
                        With one
                            .Info.SmoothingMode = mprint_info.PrinterInfo.SmoothingMode
                            .Info.TextRenderingHint = mprint_info.PrinterInfo.TextRenderingHint
                            .LayoutMakePrintImage(mprint_info.PrinterInfo.LabelBgImageVisible)
                        End With
                        mlayout(f) = one
                    End If
                Next
                '印刷開始
                cmm.Label = .Label
                cmm.Layouts = mlayout
                cmm.Faces = mfaces

                popup_label_error(parent)

                ' A title label is passed 0 as the unit count, so no pause happens; other jobs
                ' pass PrintUnitCount.
                If cmm.PrintLabel(parent, count, If(titlelabel, 0, .PrintUnitCount)) Then
                    success = True
                Else
                    Throw New Exception(cmm.GetLastError)
                End If
            End Using
        End With
        Return (success)
    End Function

    ''' <summary>
    ''' FileName is updated before the attempt, so it keeps the new name even when saving fails.
    ''' FileMode.Create truncates an existing file. Properties marked XmlIgnore are not written.
    ''' Errors show a message box and return False.
    ''' </summary>
    Public Function SaveAll(ByVal fn As String) As Boolean
        Dim result As Boolean = False
        mprint_info.FileName = fn
        Try
            Using file_strm As New IO.FileStream(fn, IO.FileMode.Create)
                Dim ser As New Xml.Serialization.XmlSerializer(GetType(clsLabelPrintInfo))
                If clsFileName.IsCompressType(clsFileName.enFileType.Print, fn) Then
                    ' The GZipStream is disposed before the FileStream, so the compressed trailer
                    ' is written before the file closes.
                    Using gz_strm As New IO.Compression.GZipStream(file_strm, IO.Compression.CompressionMode.Compress)
                        ser.Serialize(gz_strm, mprint_info)
                    End Using
                Else
                    ser.Serialize(file_strm, mprint_info)
                End If
            End Using
            result = True
        Catch ex As Exception
            MsgBox(clsMessage.Text("印刷設定を保存できません") & vbCrLf & ex.Message, MsgBoxStyle.Critical)
        End Try
        Return (result)
    End Function
    ''' <summary>
    ''' Deserializes a clsLabelPrintInfo and replaces mprint_info without disposing the old one.
    ''' When the file type says gzip but the data is not valid gzip, the file is reopened and read
    ''' as plain XML. FileName is set after loading because it is not serialized. Any failure shows
    ''' a message box and returns False.
    ''' </summary>
    Public Function LoadAll(ByVal fn As String) As Boolean
        Dim result As Boolean = False

        Try
            Using file_strm As New IO.FileStream(fn, IO.FileMode.Open, IO.FileAccess.Read)
                Dim work As clsLabelPrintInfo
                Dim ser As New Xml.Serialization.XmlSerializer(GetType(clsLabelPrintInfo))
                Try
                    If clsFileName.IsCompressType(clsFileName.enFileType.Print, fn) Then
                        Using gz_strm As New IO.Compression.GZipStream(file_strm, IO.Compression.CompressionMode.Decompress)
                            work = ser.Deserialize(gz_strm)
                        End Using
                    Else
                        work = ser.Deserialize(file_strm)
                    End If
                    mprint_info = work
                Catch ex As IO.InvalidDataException
                    Try
                        ' A new stream is opened because the failed gzip read has already moved
                        ' the first stream's position.
                        Using plain_strm As New IO.FileStream(fn, IO.FileMode.Open, IO.FileAccess.Read)
                            work = ser.Deserialize(plain_strm)
                            mprint_info = work
                        End Using
                    Catch ex1 As Exception
                        Throw ex1
                    End Try
                Catch ex As Exception
                    Throw ex
                End Try
            End Using

            mprint_info.FileName = fn
            result = True
        Catch ex As Exception
            MsgBox(clsMessage.Text("印刷設定を読込めません") & vbCrLf & ex.Message, MsgBoxStyle.Critical)
        End Try

        Return (result)
    End Function
    ''' <summary>
    ''' Shows the error dialog only when the label has errors. Choosing Abort throws, which unwinds
    ''' the calling print route before any page is produced.
    ''' </summary>
    Private Sub popup_label_error(ByVal parent As Form)
        If mprint_info.Label.ErrorList.Count > 0 Then
            Using err_dlg As New frmLabelError
                With err_dlg
                    .Label = mprint_info.Label
                    .cmdCancelPrint.Visible = True
                    If .ShowDialog(parent) = DialogResult.Abort Then Throw New Exception(clsMessage.Text(""))
                End With
            End Using
        End If
    End Sub
    'Cls----------------------------------------------------------------------------
    Private Class cls_error_list_converter : Inherits ComponentModel.StringConverter
        ''' <summary>
        ''' Text shown in the property grid: "---" for anything that is not a List(Of String), a
        ''' count message for a non-empty list, and the "none" text for an empty one. Other target
        ''' types go to the base converter.
        ''' </summary>
        Public Overrides Function ConvertTo(context As ComponentModel.ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) Then
                Dim sVal As String = "---"
                If TypeOf value Is List(Of String) Then
                    Dim list As List(Of String) = value
                    If list.Count > 0 Then
                        sVal = String.Format(clsMessage.Text("{0}件のエラー"), list.Count)
                    Else
                        sVal = clsMessage.Text("なし")
                    End If
                End If
                Return (sVal)
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class
    ''' <summary>
    ''' Modal property editor that opens the error dialog for the edited clsLabelPrintInfo when its
    ''' list is not empty. It returns the value unchanged.
    ''' </summary>
    Public Class cls_error_list : Inherits Drawing.Design.UITypeEditor
        Public Overrides Function GetEditStyle(context As ComponentModel.ITypeDescriptorContext) As Drawing.Design.UITypeEditorEditStyle
            Return (Drawing.Design.UITypeEditorEditStyle.Modal)
        End Function
        Public Overrides Function EditValue(context As ComponentModel.ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
            Dim jpi As clsLabelPrintInfo = context.Instance
            If jpi.ErrorList.Count > 0 Then
                Using err_dlg As New frmLabelError
                    With err_dlg
                        .PrintInfo = jpi
                        .ShowDialog()
                    End With
                End Using
            End If
            Return (value)
        End Function
    End Class
    '外部への値--------------------------------------------------------------------------
    <Serializable()>
    <ComponentModel.DefaultProperty("PrintCount")>
    <ComponentModel.TypeConverter(GetType(PropertyDisplayConverter))>
    Public Class clsLabelPrintInfo : Implements IDisposable
        ''' <summary>
        ''' Category names used by the property grid attributes below.
        ''' </summary>
        Private Const CATEGORY_LABEL As String = "パターンファイル情報"
        Private Const CATEGORY_IMPORT_DATA As String = "差込 データ"
        Private Const CATEGORY_IMPORT_ITEM As String = "差込 項目"
        Private Const CATEGORY_OUTPUT As String = "出力"
        Private Const CATEGORY_OUTPUT_INFO As String = "出力情報"

        Private Class cls_select_list_converter : Inherits ComponentModel.StringConverter
            Public Overrides Function GetStandardValuesSupported(context As ComponentModel.ITypeDescriptorContext) As Boolean
                Return (True)
            End Function
            ''' <summary>
            ''' Lists table names for ImportTableName and field names for any property whose name
            ''' contains "ImportField"; every other property gets an empty list.
            ''' </summary>
            Public Overrides Function GetStandardValues(context As ComponentModel.ITypeDescriptorContext) As ComponentModel.TypeConverter.StandardValuesCollection
                Dim jpi As clsLabelPrintInfo = context.Instance
                Dim sL As String() = New String() {}
                Select Case context.PropertyDescriptor.Name
                    Case "ImportTableName"
                        sL = jpi.SelectTables
                    Case Else
                        If context.PropertyDescriptor.Name.Contains("ImportField") Then sL = jpi.SelectFields
                End Select
                Return (New ComponentModel.TypeConverter.StandardValuesCollection(sL))
            End Function
            ''' <summary>
            ''' Not exclusive, so the grid also accepts a name typed by hand that is not in the
            ''' list.
            ''' </summary>
            Public Overrides Function GetStandardValuesExclusive(context As ComponentModel.ITypeDescriptorContext) As Boolean
                Return (False)
            End Function
        End Class

        ''' <summary>
        ''' Display names for the grid come from the EnumDisplayName attributes.
        ''' </summary>
        <ComponentModel.TypeConverter(GetType(EnumDisplayNameConverter))>
        Public Enum enPrinterTitle
            <EnumDisplayName("なし")>
            No
            <EnumDisplayName("先に印刷")>
            First
            <EnumDisplayName("後に印刷")>
            Last
        End Enum

        Private mfile_name As String = ""     'ファイル自体の名前

        Private mlabel As clsLabel = Nothing     'パターン情報
        Private mlabel_fullname As String = ""   'パターンファイル名(フルパス)
        Private mlabel_count As Boolean = True

        Private mimport_name_actual As String = ""   '実際に使用した差込ファイル名(フルパス)
        Private mimport_name As String = ""   '差込ファイル名(フルパス)
        Private mimport_table As String = ""   '差し込みテーブル名(シート名)
        Private mimport_header As Boolean = True  'テーブルの一行目がタイトル行
        ''' <summary>
        ''' Kept in step with mimport_codepage by both property setters.
        ''' </summary>
        Private mimport_encode As String = "Unicode (UTF-8)" '文字コード
        Private mimport_codepage As Integer = 65001   'コードページ
        Private mimport_delimiter As clsCsvFile.enDelimitor = clsCsvFile.enDelimitor.dmAuto   '区切り文字
        Private mimport_quotes As Boolean = True   '""を含むかどうか
        Private mimport_trimspace As Boolean = False  '該当項目の前後の空白を削除する
        Private mimport_field_label As String = ""     '(Str)パターン名を指定するフィールド
        Private mimport_field_label_save_name As String = ""   'パターン単位で保存するとき、保存ファイル名を指定するフィールド
        ''' <summary>
        ''' Element 0 is the front and element 1 the back; the property pairs ...1 and ...2 edit
        ''' these slots.
        ''' </summary>
        Private mimport_field_face_index As String() = New String() {"", ""} '(Int)表面、裏面インデックスを指定するフィールド
        Private mimport_field_face_name As String() = New String() {"", ""}  '表面、裏面名称を指定するフィールド
        Private mimport_field_count As String = ""     '(Int)枚数を指定するフィールド
        Private moutput_file_name As String = ""    '出力ファイル名(プリンター）
        ''' <summary>
        ''' 0 means no limit at this end, as the property descriptions state.
        ''' </summary>
        Private mpage_start As Integer = 0     '(Int)印刷開始位置(1～)
        Private mpage_end As Integer = 0       '(Int)印刷最終位置(～
        Private mprint_comment As String = "LunaPrint" '印刷時の表示用コメント
        Private mprint_count As Integer = 1    '印刷枚数
        ''' <summary>
        ''' Spare copies printed beyond the data, per the field's own description.
        ''' </summary>
        Private mprint_add_count As Integer = 0 '予備枚数（単一データの印刷でパターンを余分に印刷する枚数）
        Private mprint_pause As Boolean = False 'スプールからデータを作成するとき印刷直前に止める
        Private mprint_unit_count As Integer = 0   '一時停止枚数単位
        Private mprint_info_overwrite As Boolean = False '版に印刷情報を書き込めるかどうか

        ''' <summary>
        ''' Filled by callers for cls_select_list_converter; never serialized.
        ''' </summary>
        Private mselect_table_names As String() = New String() {}          'テーブルのリスト
        Private mselect_field_names As String() = New String() {}          'フィールドのリスト-----------------------------------------------------------

        Private merror_list As New List(Of String)
        Private merror_list_enable As Boolean = True

#Region "IDisposable Support"
        Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

        ''' <summary>
        ''' Only the label is disposed; the error lists are left to the garbage collector.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If Not mlabel Is Nothing Then
                        mlabel.Dispose()
                        mlabel = Nothing
                    End If
                End If

            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements System.IDisposable.Dispose
            ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region


        Public Sub New()
        End Sub
        <Xml.Serialization.XmlIgnore()>
        <ComponentModel.Browsable(False)>
        Public Property FileName As String
            Get
                Return (mfile_name)
            End Get
            Set(value As String)
                mfile_name = value
            End Set
        End Property
        Public Function Directory() As String
            Return (clsFileName.GetDirectoryName(mfile_name, ""))
        End Function
        ''' <summary>
        ''' Reaches through the label, so it throws while no label is set.
        ''' </summary>
        Public Function PrinterInfo() As clsPrinterInfo
            Return (mlabel.PrinterInfo)
        End Function
        Public Function Document() As Printing.PrintDocument
            Return (mlabel.PrinterInfo.Document)
        End Function
        <ComponentModel.Browsable(False)>
        Public Property Label As clsLabel
            Get
                Return (mlabel)
            End Get
            Set(value As clsLabel)
                ' Every assignment attaches a new PrintDocument and resets PrintComment to the
                ' label file name without its extension. Assigning Nothing throws.
                mlabel = value
                mlabel.PrinterInfo.Document = New Printing.PrintDocument()
                PrintComment = clsFileName.GetFileNameWithoutExtension(mlabel.LabelFile, "")
            End Set
        End Property
        <ComponentModel.Description("パターンファイルのフルパス")>
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_LABEL)>
        <ComponentModel.ReadOnly(True)>
        <PropertyDisplayName("ファイル名")>
        Public Property LabelFullName() As String
            Get
                Return (mlabel_fullname)
            End Get
            Set(ByVal value As String)
                mlabel_fullname = value
            End Set
        End Property
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_DATA)>
        <ComponentModel.Browsable(False)>
        <PropertyDisplayName("実際の差込ファイルフルパス")>
        Public Property ImportFileActual() As String
            Get
                Return (mimport_name_actual)
            End Get
            Set(value As String)
                mimport_name_actual = value
            End Set
        End Property


        <PropertyDisplayName("ファイル名")>
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_DATA)>
        <PropertyFileExtention(clsFileName.enFileType.Import)>
        <ComponentModel.Editor(GetType(clsFileNameEditorExt), GetType(Drawing.Design.UITypeEditor))>
        <ComponentModel.Description("データファイル名")>
        Public Property ImportFile() As String
            Get
                Return (mimport_name)
            End Get
            Set(ByVal value As String)
                mimport_name = value
            End Set
        End Property
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_DATA)>
        <PropertyDisplayName("テーブル名")>
        <ComponentModel.TypeConverter(GetType(cls_select_list_converter))>
        <ComponentModel.Description("データテーブル名、シート名")>
        Public Property ImportTableName() As String
            Get
                Return (mimport_table)
            End Get
            Set(ByVal value As String)
                mimport_table = value
            End Set
        End Property
        <PropertyDisplayName("ヘッダー")>
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_DATA)>
        <ComponentModel.TypeConverter(GetType(clsBooleanTextConverter))>
        <clsBooleanTextConverter("あり", "なし")>
        <ComponentModel.Description("エクセルまたはテキストファイルの1行目をヘッダーとして扱う")>
        Public Property ImportFileHeader() As Boolean
            Get
                Return (mimport_header)
            End Get
            Set(ByVal value As Boolean)
                mimport_header = value
            End Set
        End Property
        <PropertyDisplayName("エンコード")>
        <ComponentModel.TypeConverter(GetType(clsEncodeNameConverter))>
        <Xml.Serialization.XmlIgnore()>
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_DATA)>
        <ComponentModel.Description("データファイルの文字コード")>
        Public Property ImportFileEncode() As String
            Get
                Return (mimport_encode)
            End Get
            Set(ByVal value As String)
                ' Empty names are ignored. The name is stored before the lookup, so if the lookup
                ' throws, the name changes but the code page keeps its old value. Only the code
                ' page is serialized; its setter rebuilds the name on load.
                If value.Length > 0 Then
                    Try
                        mimport_encode = value
                        mimport_codepage = clsEncode.GetEncodingInfo(value).CodePage
                    Catch ex As Exception
                    End Try
                End If
            End Set
        End Property
        <ComponentModel.Browsable(False)>
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_DATA)>
        Public Property ImportFileCodePage() As Integer
            Get
                Return (mimport_codepage)
            End Get
            Set(ByVal value As Integer)
                mimport_codepage = value
                ' The name is taken from the encoding's display name, so it may not match text
                ' typed earlier.
                mimport_encode = clsEncode.GetEncodingInfo(value).DisplayName
            End Set
        End Property
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_DATA)>
        <PropertyDisplayName("区切り文字")>
        <ComponentModel.Description("項目の区切り文字")>
        Public Property ImportFileDelimitor() As clsCsvFile.enDelimitor
            Get
                Return (mimport_delimiter)
            End Get
            Set(ByVal value As clsCsvFile.enDelimitor)
                mimport_delimiter = value
            End Set
        End Property
        <ComponentModel.Description("項目を囲む """" があるかどうか")>
        <clsBooleanTextConverter("あり", "なし")>
        <PropertyDisplayName(""""" 囲み")>
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_DATA)>
        <ComponentModel.TypeConverter(GetType(clsBooleanTextConverter))>
        Public Property ImportFileQuotes() As Boolean
            Get
                Return (mimport_quotes)
            End Get
            Set(ByVal value As Boolean)
                mimport_quotes = value
            End Set
        End Property
        <ComponentModel.Description("項目の前後の空白を取り除くかどうか")>
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_DATA)>
        <ComponentModel.TypeConverter(GetType(clsBooleanTextConverter))>
        <clsBooleanTextConverter("する", "しない")>
        <PropertyDisplayName("空白除去")>
        Public Property ImportFileTrimSpace() As Boolean
            Get
                Return (mimport_trimspace)
            End Get
            Set(value As Boolean)
                mimport_trimspace = value
            End Set
        End Property
        <ComponentModel.Description("パターン名を指定するフィールド名")>
        <PropertyDisplayName("パターン選択指定")>
        <ComponentModel.TypeConverter(GetType(cls_select_list_converter))>
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_ITEM)>
        Public Property ImportFieldLabelName() As String
            Get
                Return (mimport_field_label)
            End Get
            Set(ByVal value As String)
                mimport_field_label = value
            End Set
        End Property
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_ITEM)>
        <PropertyDisplayName("表面のインデックス")>
        <ComponentModel.Description("パターン表面インデックス(0～)を指定するフィールド")>
        <ComponentModel.TypeConverter(GetType(cls_select_list_converter))>
        <Xml.Serialization.XmlIgnore()>
        Public Property ImportFieldFaceIndex1() As String
            Get
                Return (mimport_field_face_index(0))
            End Get
            Set(ByVal value As String)
                mimport_field_face_index(0) = value
            End Set
        End Property
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_ITEM)>
        <PropertyDisplayName("裏面のインデックス")>
        <ComponentModel.TypeConverter(GetType(cls_select_list_converter))>
        <ComponentModel.Description("パターン裏面インデックス(0～)を指定するフィールド")>
        <Xml.Serialization.XmlIgnore()>
        Public Property ImportFieldFaceIndex2() As String
            Get
                Return (mimport_field_face_index(1))
            End Get
            Set(ByVal value As String)
                mimport_field_face_index(1) = value
            End Set
        End Property
        <ComponentModel.Description("パターンの表面名称を指定するフィールド名")>
        <PropertyDisplayName("表面の名称指定")>
        <ComponentModel.TypeConverter(GetType(cls_select_list_converter))>
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_ITEM)>
        <Xml.Serialization.XmlIgnore()>
        Public Property ImportFieldFaceName1() As String
            Get
                Return (mimport_field_face_name(0))
            End Get
            Set(ByVal value As String)
                mimport_field_face_name(0) = value
            End Set
        End Property
        <ComponentModel.Description("パターンの裏面名称を指定するフィールド名")>
        <PropertyDisplayName("裏面の名称指定")>
        <ComponentModel.TypeConverter(GetType(cls_select_list_converter))>
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_ITEM)>
        <Xml.Serialization.XmlIgnore()>
        Public Property ImportFieldFaceName2() As String
            Get
                Return (mimport_field_face_name(1))
            End Get
            Set(ByVal value As String)
                mimport_field_face_name(1) = value
            End Set
        End Property
        <ComponentModel.Description("印刷枚数を指定するフィールド名")>
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_ITEM)>
        <PropertyDisplayName("枚数指定")>
        <ComponentModel.TypeConverter(GetType(cls_select_list_converter))>
        Public Property ImportFieldPrintCount() As String
            Get
                Return (mimport_field_count)
            End Get
            Set(ByVal value As String)
                mimport_field_count = value
            End Set
        End Property
        <ComponentModel.Description("保存するパターン名を指定するフィールド名")>
        <ComponentModel.TypeConverter(GetType(cls_select_list_converter))>
        <PropertyDisplayName("パターン保存指定")>
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_ITEM)>
        Public Property ImportFieldLabelSaveName() As String
            Get
                Return (mimport_field_label_save_name)
            End Get
            Set(ByVal value As String)
                mimport_field_label_save_name = value
            End Set
        End Property
        <ComponentModel.TypeConverter(GetType(clsBooleanTextConverter))>
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_IMPORT_ITEM)>
        <clsBooleanTextConverter("する", "しない")>
        <ComponentModel.Description("保存ファイル名の禁止文字 \ / ? : * "" > < | を全角に変換します")>
        <PropertyDisplayName("禁止文字の全角変換")>
        Public Property ImportSaveNameToWide As Boolean = False
        ''' <summary>
        ''' Serialized form of both face index fields; setting it replaces the array the ...1 and
        ''' ...2 properties edit.
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public Property ImportFieldFaceIndex() As String()
            Get
                Return mimport_field_face_index
            End Get
            Set(ByVal value As String())
                mimport_field_face_index = value
            End Set
        End Property
        <ComponentModel.Browsable(False)>
        Public Property ImportFieldFaceName() As String()
            Get
                Return mimport_field_face_name
            End Get
            Set(ByVal value As String())
                mimport_field_face_name = value
            End Set
        End Property
        <ComponentModel.Editor(GetType(clsFileNameEditorExt), GetType(Drawing.Design.UITypeEditor))>
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_OUTPUT)>
        <ComponentModel.Description("出力ファイル名を指定します(拡張子は.PRN固定です)")>
        <PropertyDisplayName("出力ファイル")>
        Public Property OutputFileName() As String
            Get
                Return (moutput_file_name)
            End Get
            Set(ByVal value As String)
                ' A name with a directory gets its extension replaced by .PRN, so "C:\out\a.txt"
                ' becomes "C:\out\a.PRN". A bare name with no directory becomes empty, and Replace
                ' removes each occurrence of the extension text in the path.
                Dim fn As String = value.Trim
                If fn.Length > 0 Then
                    Dim dir As String = clsFileName.GetDirectoryName(fn, "")
                    If dir.Length > 0 Then
                        Dim ext As String = clsFileName.GetExtension(fn, "")
                        If ext.Length > 0 Then
                            fn = fn.Replace(ext, "")
                        End If
                        fn &= ".PRN"
                    Else
                        fn = ""
                    End If
                End If
                moutput_file_name = fn
            End Set
        End Property

        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_OUTPUT)>
        <ComponentModel.Description("印刷開始ページ(1～)、0のとき全ページ")>
        <PropertyDisplayName("開始ページ")>
        Public Property StartPageIndex() As Integer
            Get
                Return mpage_start
            End Get
            Set(ByVal value As Integer)
                ' Negative values are ignored and the old value is kept.
                If value >= 0 Then mpage_start = value
            End Set
        End Property
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_OUTPUT)>
        <ComponentModel.Description("印刷終了ページ(1～)、0のとき最終ページまで")>
        <PropertyDisplayName("終了ページ")>
        Public Property EndPageIndex() As Integer
            Get
                Return mpage_end
            End Get
            Set(ByVal value As Integer)
                If value >= 0 Then mpage_end = value
            End Set
        End Property
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_OUTPUT)>
        <ComponentModel.Description("印刷データの注釈を設定できます")>
        <PropertyDisplayName("注釈")>
        Public Property PrintComment() As String
            Get
                Return (mprint_comment)
            End Get
            Set(ByVal value As String)
                mprint_comment = value
            End Set
        End Property
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_OUTPUT)>
        <ComponentModel.Description("単独印刷時の枚数を指定します")>
        <PropertyDisplayName("印刷枚数")>
        Public Property PrintCount() As Integer
            Get
                Return (mprint_count)
            End Get
            Set(ByVal value As Integer)
                ' Only 1 to 9998 are accepted; anything else leaves the old count.
                If value > 0 AndAlso value < 9999 Then mprint_count = value
            End Set
        End Property
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_OUTPUT)>
        <ComponentModel.Description("差込印刷でパターンを余分に印刷する枚数")>
        <PropertyDisplayName("予備枚数")>
        Public Property PrintAddCount() As Integer
            Get
                Return (mprint_add_count)
            End Get
            Set(ByVal value As Integer)
                ' Any value below 99, including negatives, is accepted; 99 or more is ignored.
                If value < 99 Then mprint_add_count = value
            End Set
        End Property
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_OUTPUT)>
        <ComponentModel.TypeConverter(GetType(clsBooleanTextConverter))>
        <clsBooleanTextConverter("停止する", "停止しない")>
        <PropertyDisplayName("一時停止")>
        <ComponentModel.Description("差込印刷と保存で出力前に一時停止します")>
        Public Property PrintPause() As Boolean
            Get
                Return (mprint_pause)
            End Get
            Set(ByVal value As Boolean)
                mprint_pause = value
            End Set
        End Property
        <ComponentModel.Category(clsLabelPrintInfo.CATEGORY_OUTPUT)>
        <PropertyDisplayName("印刷単位(枚)")>
        <ComponentModel.Description("CMM直接出力で指定枚数ごとに一時停止します(0:停止なし)")>
        Public Property PrintUnitCount() As Integer
            Get
                Return (mprint_unit_count)
            End Get
            Set(value As Integer)
                ' No range check is applied; 0 means no pause, per its description.
                mprint_unit_count = value
            End Set
        End Property
        <ComponentModel.TypeConverter(GetType(cls_error_list_converter))>
        <ComponentModel.Editor(GetType(cls_error_list), GetType(Drawing.Design.UITypeEditor))>
        <ComponentModel.Description("版のエラー情報")>
        <ComponentModel.Category(CATEGORY_OUTPUT_INFO)>
        <PropertyDisplayName("エラー情報")>
        <ComponentModel.ReadOnly(True)>
        <Xml.Serialization.XmlIgnore()>
        Public ReadOnly Property ErrorListDisplay As List(Of String)
            Get
                ' The same list object as ErrorList, exposed read-only so the grid shows the
                ' converter's summary text.
                Return (merror_list)
            End Get
        End Property
        <ComponentModel.Category(CATEGORY_OUTPUT_INFO)>
        <clsBooleanTextConverter("する", "しない")>
        <PropertyDisplayName("エラー表示")>
        <ComponentModel.Description("エラー表示の有無を選択")>
        <ComponentModel.TypeConverter(GetType(clsBooleanTextConverter))>
        <Xml.Serialization.XmlIgnore()>
        Public Property ErrorListEnable() As Boolean
            Get
                Return (merror_list_enable)
            End Get
            Set(value As Boolean)
                merror_list_enable = value
            End Set
        End Property
        <ComponentModel.Category("内部で使用")>
        <ComponentModel.Browsable(False)>
        <Xml.Serialization.XmlIgnore()>
        <ComponentModel.Description("エラー情報")>
        Public Property ErrorList As List(Of String)
            Get
                Return merror_list
            End Get
            Set(value As List(Of String))
                merror_list = value
            End Set
        End Property
        Public Sub ErrorListClear()
            merror_list.Clear()
        End Sub
        ''' <summary>
        ''' Prefixes the first tab-separated column of each entry with the 1-based index. With pidx
        ''' 2, "Name&lt;tab&gt;msg" becomes "3 / Name&lt;tab&gt;msg".
        ''' </summary>
        Public Sub ErrorListAdd(ByVal pidx As Integer, ByVal elist As List(Of String))
            For Each s As String In elist
                Dim str() As String = s.Split(vbTab)
                str(0) = String.Format("{0} / {1}", pidx + 1, str(0))
                merror_list.Add(Join(str, vbTab))
            Next
        End Sub


        <ComponentModel.Browsable(False)>
        <Xml.Serialization.XmlIgnore()>
        <ComponentModel.Description("データテーブル名のリスト")>
        <ComponentModel.Category("内部で使用")>
        Public Property SelectTables As String()
            Get
                Return mselect_table_names
            End Get
            Set(value As String())
                mselect_table_names = value
            End Set
        End Property


        <ComponentModel.Description("データフィールド名のリスト")>
        <Xml.Serialization.XmlIgnore()>
        <ComponentModel.Browsable(False)>
        <ComponentModel.Category("内部で使用")>
        Public Property SelectFields As String()
            Get
                Return mselect_field_names
            End Get
            Set(value As String())
                mselect_field_names = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Raised once at the start of each label by print_page_ex. The handler sets up the label for
    ''' that page and decides HasMorePages.
    ''' </summary>
    Public Event PageUpdate(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs)

    ''' <summary>
    ''' Prints through the caller's PrintDocument, or shows it in a preview dialog, always building
    ''' images at 100 dpi. It does not reset mface_index, so it relies on the value 0 that the field
    ''' starts with and that print_page_ex leaves after a complete label. Errors show a message box
    ''' and return False.
    ''' </summary>
    Public Function DoPrint(ByVal pd As Printing.PrintDocument, ByVal count As Integer, Optional ByVal preview As Boolean = False) As Boolean
        Dim success As Boolean = False
        With pd
            With .PrinterSettings
                .PrintToFile = False
                .Copies = count
                If .CanDuplex Then .Duplex = Printing.Duplex.Default
            End With
        End With

        Try
            AddHandler pd.PrintPage, AddressOf print_page_ex

            With pd.DefaultPageSettings
                ' Raw dpi is cleared so nothing switches the page unit to pixels.
                mprint_area = clsPrinter.InchToMm(.PrintableArea)
                mprint_raw_dpi = SizeF.Empty
            End With
            If preview Then
                Using ppdlg As New PrintPreviewDialog
                    With ppdlg
                        .Document = pd
                        .ShowDialog()
                    End With
                End Using
            Else
                pd.Print()
            End If
            success = True
        Catch ex As Exception
            MsgBox(String.Format(clsMessage.Text("印刷できません - {0}"), ex.Message), MsgBoxStyle.Critical)
        Finally
            RemoveHandler pd.PrintPage, AddressOf print_page_ex
        End Try
        Return (success)
    End Function

    ''' <summary>
    ''' HasMorePages as the PageUpdate handler left it, held until the label's back face has been
    ''' drawn.
    ''' </summary>
    Private mpage_more As Boolean = False
    ''' <summary>
    ''' パターンの最初の面で PageUpdate を発生させ(呼び出し側がそのページのパターンと HasMorePages を
    ''' 決める)、表面・裏面を1ページずつ描く
    ''' </summary>
    Private Sub print_page_ex(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs)
        ' Only on a label's first face: the caller is asked for the next label, mfaces is chosen
        ' from whether the back slot is valid, and the images are rebuilt.
        If mface_index = 0 Then
            RaiseEvent PageUpdate(Me, e)
            ' A cancel returns without drawing and leaves the cursor at 0.
            If e.Cancel Then Return
            mpage_more = e.HasMorePages
            mfaces = If(face_convert(1) < 0, {0}, {0, 1})
            ' PrintPage の単位(1/100インチ)に合わせて 100dpi で作成
            If MakeImage(New SizeF(100, 100), mprint_area) <= 0 Then Return
        End If
        DrawFields(e.Graphics, mfaces(mface_index), 0)
        mface_index = (mface_index + 1) Mod mfaces.Length
        ' With two faces and more labels to come: the front page reports more because the cursor
        ' is 1, and the back page reports more through mpage_more. The next event then raises
        ' PageUpdate again.
        e.HasMorePages = mface_index > 0 OrElse mpage_more
    End Sub
    ''' <summary>
    ''' Rebuilds the images with the last stored resolution and area; the number of valid slots is
    ''' discarded.
    ''' </summary>
    Public Sub MakeImage()
        If MakeImage(mprint_raw_dpi, mprint_area) <= 0 Then
            Return
        End If

    End Sub
End Class
End Namespace
