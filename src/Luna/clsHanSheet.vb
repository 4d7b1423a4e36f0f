Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing

Namespace Luna
<TypeConverter(GetType(PropertyDisplayConverter))> _
Partial Public Class clsHanSheet
#Region "props"
    '--- 版
    Private mhan_info As clsHanSheetInfo
    '--- 展開用 プロパティ
    '版の印刷可能領域
    Private mhan_bound As RectangleF
    'ページサイズ
    Private mhan_psize As SizeF
    ''' <summary>
    ''' Number of slots across (Width = columns) and down (Height = rows), set only by HanLayout;
    ''' HanPrint, HanSaveImport, HanLabelCount and label_position all size their loops and arrays
    ''' from it, so a stale value after a settings change misplaces every slot.
    ''' </summary>
    Private mhan_count As Size
    ''' <summary>
    ''' Regular spacing in millimetres between neighbouring slots, taken from ColGap and RowGap or
    ''' recomputed by HanLayout when GapAuto is on.
    ''' </summary>
    Private mhan_gap As SizeF
    ''' <summary>
    ''' Extra spacing in millimetres added once at the middle of the grid; HanLayout forces each
    ''' axis to zero whenever that axis ends up with an odd slot count, because an odd count has no
    ''' boundary between two equal halves.
    ''' </summary>
    Private mhan_cgap As SizeF
    '--- 印刷用
    Private mprint_cancel As Boolean
    Private mprint_pause As Boolean
    '--- 面（HanPrint の face と LabelPrintFace の添字）
    Public Enum arySide
        ''' <summary>
        ''' Preview is -1 so that HanPrint's Choose(face + 2, ...) lands on the first, empty face
        ''' name, and so that HanPrint switches to LabelPreviewFace instead of indexing
        ''' LabelPrintFace.
        ''' </summary>
        Preview = -1
        Front = 0
        Rear = 1
        ''' <summary>
        ''' Title is index 2 of the three-entry LabelPrintFace array; HanPrint looks it up like
        ''' Front and Rear, but only face 1 picks the rear direction and mirror settings, so Title
        ''' uses the front ones.
        ''' </summary>
        Title = 2
    End Enum

    ''' <summary>
    ''' The single-DPI settings constructor is the only path that calls init_header, so sheets built
    ''' here start with a header font and the four default header texts.
    ''' </summary>
    Public Sub New(ByVal dpi As Single)
        mhan_info = New clsHanSheetInfo(dpi)
    End Sub
    ''' <summary>
    ''' This path skips init_header, so the header font stays Nothing and the four header texts stay
    ''' empty until a user or a loaded file fills them; layout_header then creates a fallback font
    ''' on first use.
    ''' </summary>
    Public Sub New(ByVal dpix As Single, ByVal dpiy As Single)
        mhan_info = New clsHanSheetInfo(dpix, dpiy)
    End Sub
#End Region
    ''' <summary>
    ''' Replacing the settings object does not refresh the cached layout fields, so HanLayout has to
    ''' be called again before anything is drawn.
    ''' </summary>
    <Category("版"), Description("設定内容")> _
    Public Property HanInfo() As clsHanSheetInfo
        Get
            Return mhan_info
        End Get
        Set(ByVal Value As clsHanSheetInfo)
            mhan_info = Value
        End Set
    End Property
#Region "file operation"
    ''' <summary>
    ''' Writes the current settings to fn with XmlSerializer, compressing with GZip when clsFileName
    ''' classes the name as a compressed sheet; returns True on success, while any exception is
    ''' reported in a message box and yields False.
    ''' </summary>
    Public Function SaveAll(ByVal fn As String) As Boolean
        Dim result As Boolean = False
        ' HanFile is set before the write is attempted, so it holds the new name even when writing
        ' then fails; HanFile itself carries XmlIgnore and is not part of the saved XML.
        mhan_info.HanFile = fn
        Try
            ' FileMode.Create truncates an existing file, so a failed serialization can leave a
            ' partial or empty file behind.
            Using fs As New FileStream(fn, FileMode.Create)
                Dim serializer As New  _
                    XmlSerializer(GetType(clsHanSheetInfo))
                ' The GZipStream is nested inside the FileStream's Using, so it is disposed first
                ' and flushes its compressed trailer before the file is closed.
                If clsFileName.IsCompressType(clsFileName.enFileType.Sheet, fn) Then
                    Using GZipStream As New GZipStream( _
                        fs, CompressionMode.Compress)
                        serializer.Serialize(GZipStream, mhan_info)
                    End Using
                Else
                    ' XmlSerializer writes only public read-write properties not marked XmlIgnore,
                    ' which is why the grid wrappers such as MargineLeft or LabelPrintFace1 carry
                    ' XmlIgnore while the arrays and structures behind them are saved.
                    serializer.Serialize(fs, mhan_info)
                End If
            End Using
            result = True
        Catch ex As Exception
            MsgBox("clsLayout.SaveAll " + ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Reads settings from fn, decompressing when the name is of the compressed sheet type, and
    ''' replaces the current settings only after deserialization succeeds, so a bad file leaves the
    ''' old settings untouched; failures show a message box and return False.
    ''' </summary>
    Public Function LoadAll(ByVal fn As String) As Boolean
        Dim result As Boolean = False
        Try
            Using fs As New FileStream(fn, FileMode.Open, _
                                       FileAccess.Read)
                ' XmlSerializer builds the object through clsHanSheetInfo's parameterless
                ' constructor, so any element missing from the file keeps that constructor's
                ' default, and init_header is not run for loaded sheets.
                Dim serializer As New XmlSerializer(GetType(clsHanSheetInfo))
                Dim info As clsHanSheetInfo
                If clsFileName.IsCompressType(clsFileName.enFileType.Sheet, fn) Then
                    Using GZipStream As New GZipStream( _
                        fs, CompressionMode.Decompress)
                        info = _
                            CType(serializer.Deserialize(GZipStream), clsHanSheetInfo)
                    End Using
                Else
                    info = CType(serializer.Deserialize(fs), clsHanSheetInfo)
                End If
                mhan_info = info
            End Using
            ' HanFile is XmlIgnore and never read from the file, so it is restored from the path
            ' just opened; the %SHEET% header field and HanDirectory depend on it.
            mhan_info.HanFile = fn
            result = True
        Catch ex As Exception
            MsgBox("clsLayout.LoadAll " + ex.Message)
        End Try
        Return result
    End Function
#End Region
#Region "版展開"
    ''' <summary>
    ''' 用紙に割り付けできるパターンの最大数を取得（余白指定による）
    ''' </summary>
    ''' <returns></returns>
    Public Function LayoutMaxCount() As Size
        ' Starts from the count that fits with no gaps at all, the integer part of bound divided
        ' by slot size, and then steps down until the total width including gaps and centre gap is
        ' strictly smaller than the bound. Example: bound 190 mm, slot 50 mm, gap 5 mm, no centre
        ' gap gives Fix(3.8) = 3, and 3*50 + 2*5 = 160 < 190, so 3 columns. Requires a non-zero
        ' slot size, which HanLayout checks before calling.
        Dim szCount As Point
        Dim szMax As New Point(Fix(mhan_bound.Width / mhan_psize.Width), _
                               Fix(mhan_bound.Height / mhan_psize.Height))
        szCount = szMax
        ' With a centre gap the grid must stay even, so stepping by one would pass through odd
        ' counts that HanLayout would then have to strip of the centre gap anyway.
        Dim step_count As New Point(1, 1)
        ' With a center gap the count steps down by two from an even start.
        If mhan_cgap.Width <> 0 Then
            step_count.X = 2
            If (szCount.X And 1) <> 0 Then
                szCount.X -= 1
            End If
        End If
        If mhan_cgap.Height <> 0 Then
            step_count.Y = 2
            If (szCount.Y And 1) <> 0 Then
                szCount.Y -= 1
            End If
        End If
        ' Width of n slots is n slot widths plus n-1 regular gaps plus one centre gap. Example:
        ' bound 190 mm, slot 50 mm, gap 5 mm, centre gap 10 mm: start 3 is odd so 2, then 2*50 + 5
        ' + 10 = 115 < 190, giving 2 columns.
        While szCount.X > 0
            Dim w As Single = _
                szCount.X * mhan_psize.Width + _
                (szCount.X - 1) * mhan_gap.Width + mhan_cgap.Width
            ' The comparison is >=, so an exact fit is rejected: bound 200 mm with 50 mm slots and
            ' no gaps starts at 4, 4*50 = 200 is not below 200, so the result drops to 3.
            If w >= mhan_bound.Width Then
                szCount.X -= step_count.X
            Else
                Exit While
            End If
        End While
        ' Same shrinking rule for rows; a count can reach zero or below zero when even one slot
        ' does not fit, and the result then carries that value.
        While szCount.Y > 0
            Dim h As Single = _
                szCount.Y * mhan_psize.Height + _
                (szCount.Y - 1) * mhan_gap.Height + mhan_cgap.Height
            If h >= mhan_bound.Height Then
                szCount.Y -= step_count.Y
            Else
                Exit While
            End If
        End While
        Return New Size(szCount.X, szCount.Y)
    End Function
    ''' <summary>
    ''' 版設定から配置（mhan_bound, mhan_psize, mhan_count, mhan_gap, mhan_cgap）を計算
    ''' </summary>
    Public Sub HanLayout()
        ' Converts the settings into the cached millimetre layout: slot size, printable bound from
        ' margins, regular and centre gaps, and the slot counts, with optional automatic gaps and
        ' automatic centring. Everything stays in millimetres; HanPrint and label_position convert
        ' to pixels later.
        With mhan_info
            ' Page size comes from SizeInfo in millimetres and is the same value label_position
            ' later uses as the denominator when scaling the bound's left and top to pixels.
            Dim page As SizeF = .SizeInfo.Size
            mhan_psize = .LabelSize
            '版のパターン（差込マップが面の名前と数を参照する）
            .Label = New clsLabel(.LabelSize, Color.White, 2)
            ' When a pattern file is named and loads, its own size replaces the provisional
            ' LabelSize unless LabelSizeOverride forces the provisional size; if loading fails the
            ' provisional size stays.
            If .LabelFullName.Length > 0 AndAlso .Label.LoadAll(.LabelFullName, "", False, False) Then
                If Not .LabelSizeOverride Then mhan_psize = .Label.LabelInfo.Size
            End If
            ' Margine packs left, top, right and bottom margins into X, Y, Width and Height, so
            ' the bound's width is page width minus left and right margins. Example: page 210 mm
            ' with 10 mm each side gives a bound starting at 10 with width 190.
            mhan_bound = New RectangleF(.Margine.X, .Margine.Y, _
                page.Width - .Margine.X - .Margine.Width, page.Height - .Margine.Y - .Margine.Height)
            mhan_gap = New SizeF(.ColGap, .RowGap)
            mhan_cgap = New SizeF(.CenterColGap, .CenterRowGap)
            ' Counts are cleared before the size check so that a zero or negative slot size leaves
            ' an empty grid, which makes HanPrint place nothing.
            mhan_count = Size.Empty
            If mhan_psize.Width <= 0 OrElse mhan_psize.Height <= 0 Then Return
            ' Automatic mode takes the maximum that fits and ignores Col and Row; manual mode
            ' clamps Col and Row to that maximum.
            If .RowColAuto Then
                mhan_count = LayoutMaxCount()
            Else
                '中央間隔は偶数個配置時のみ
                If (.Col And 1) <> 0 Then mhan_cgap.Width = 0
                ' The centre gap is cleared for an odd request before LayoutMaxCount runs, so the
                ' maximum is computed with the gap that will actually apply.
                If (.Row And 1) <> 0 Then mhan_cgap.Height = 0
                Dim max As Size = LayoutMaxCount()
                ' Example: Col = 4 but only 3 fit gives 3 columns, and the check below then also
                ' clears the horizontal centre gap because 3 is odd.
                mhan_count = New Size(Math.Min(.Col, max.Width), Math.Min(.Row, max.Height))
            End If
            ' Applies to both automatic and manual results, since clamping can turn an even
            ' request into an odd count.
            If (mhan_count.Width And 1) <> 0 Then mhan_cgap.Width = 0
            If (mhan_count.Height And 1) <> 0 Then mhan_cgap.Height = 0
            ' Spreads the space left after the slots and centre gap evenly over the n-1 inner
            ' gaps. Example: bound 190 mm, three 50 mm slots, no centre gap gives (190 - 150) / 2
            ' = 20 mm. With one slot or none the gap is left as set, which avoids dividing by
            ' zero.
            If .GapAuto Then
                If mhan_count.Width > 1 Then mhan_gap.Width = _
                    (mhan_bound.Width - mhan_count.Width * mhan_psize.Width - mhan_cgap.Width) / (mhan_count.Width - 1)
                If mhan_count.Height > 1 Then mhan_gap.Height = _
                    (mhan_bound.Height - mhan_count.Height * mhan_psize.Height - mhan_cgap.Height) / (mhan_count.Height - 1)
            End If
            ' The count was still derived from the margin bound above; only the bound's position
            ' and size are replaced here. Example: page 210 mm wide and a block of 160 mm gives a
            ' left edge of (210 - 160) / 2 = 25 mm.
            If .MargineAuto Then
                '配置全体を用紙の中央に合わせる
                Dim w As Single = mhan_count.Width * mhan_psize.Width + _
                    Math.Max(mhan_count.Width - 1, 0) * mhan_gap.Width + mhan_cgap.Width
                Dim h As Single = mhan_count.Height * mhan_psize.Height + _
                    Math.Max(mhan_count.Height - 1, 0) * mhan_gap.Height + mhan_cgap.Height
                mhan_bound = New RectangleF((page.Width - w) / 2, (page.Height - h) / 2, w, h)
            End If
        End With
    End Sub
    ''' <summary>
    ''' 配置順 index のパターン位置（ppos: 列,行）と左上座標（pos: ピクセル）を求める
    ''' </summary>
    Private Sub label_position(ByVal face As Integer, ByVal pbound As Rectangle, _
                               ByVal item_size As Size, ByVal gap As Size, ByVal cgap As Size, _
                               ByVal index As Integer, ByRef ppos As Point, ByRef pos As Point)
        ' Uses the cached counts, not the size of any array, so callers must have run HanLayout
        ' with the same settings they are drawing.
        Dim cols As Integer = mhan_count.Width
        Dim rows As Integer = mhan_count.Height
        ' Only the rear face reads the second direction entry; front, title and preview all follow
        ' the first.
        Dim dir As clsHanSheetInfo.enHanMapDirection = _
            mhan_info.MapDirections(If(face = arySide.Rear, 1, 0))
        ' Turns the sequential index into a column and row. Example with 3 columns, 2 rows and
        ' index 4: Dir0 gives (1,1); Dir1 mirrors the column, (3-1-1, 1) = (1,1); Dir2 fills down
        ' each column first, (4\2, 4 Mod 2) = (2,0); Dir3 does the same starting from the right,
        ' (3-1-2, 0) = (0,0).
        Select Case dir
            Case clsHanSheetInfo.enHanMapDirection.Dir1
                ppos = New Point(cols - 1 - index Mod cols, index \ cols)
            Case clsHanSheetInfo.enHanMapDirection.Dir2
                ppos = New Point(index \ rows, index Mod rows)
            Case clsHanSheetInfo.enHanMapDirection.Dir3
                ppos = New Point(cols - 1 - index \ rows, index Mod rows)
            Case Else
                ppos = New Point(index Mod cols, index \ cols)
        End Select
        '版の印刷可能領域の左上（用紙サイズとの比でピクセルに換算）
        Dim page As SizeF = mhan_info.SizeInfo.Size
        ' The bound's millimetre offset is scaled by page pixels per page millimetre, then each
        ' slot adds one slot-plus-gap step, and slots in the right half add the centre gap.
        ' Example: pbound width 2480 px, page 210 mm, bound left 10 mm gives CInt(118.1) = 118;
        ' with 4 columns, slots 2 and 3 are pushed right by the centre gap.
        pos.X = pbound.Left + CInt(mhan_bound.Left * pbound.Width / page.Width) + _
            ppos.X * (item_size.Width + gap.Width) + If(ppos.X >= cols \ 2, cgap.Width, 0)
        ' Rows follow the same rule; with an odd row count the centre gap has already been zeroed
        ' by HanLayout, so the half test at rows \ 2 adds nothing.
        pos.Y = pbound.Top + CInt(mhan_bound.Top * pbound.Height / page.Height) + _
            ppos.Y * (item_size.Height + gap.Height) + If(ppos.Y >= rows \ 2, cgap.Height, 0)
    End Sub
#End Region
#Region "bmp/tiff"
    ''' <summary>
    ''' Progress record shared with OutputImageEvent handlers; the same instance is raised several
    ''' times per page and face, and a handler sets Cancel to stop the output.
    ''' </summary>
    Public Class clsHanSheetImageEventArg
        Public Property Cancel As Boolean = False
        Public Property StartPage As Integer = 0
        Public Property EndPage As Integer = 0
        Public Property CurrentPage As Integer = 0
        Public Property CurrentFace As Integer = 0
        Public Property FileName As String = ""
        Public Sub New(ByVal sp As Integer, ByVal ep As Integer, ByVal cp As Integer, ByVal fc As Integer)
            Me.Cancel = False
            Me.StartPage = sp
            Me.EndPage = ep
            Me.CurrentPage = cp
            Me.CurrentFace = fc
            Me.FileName = ""
        End Sub
    End Class
    ''' <summary>
    ''' Raised by OutputImage before each page and face is drawn (FileName still empty), after its
    ''' file is written (FileName set, numbered if renaming applied), and again after an extra BMP
    ''' copy is written.
    ''' </summary>
    Public Event OutputImageEvent(ByVal sender As Object, ByVal e As clsHanSheetImageEventArg)

    ''' <summary>
    ''' 画像ファイルへの出力
    ''' </summary>
    ''' <param name="hmap"></param>
    ''' <remarks></remarks>
    Public Sub OutputImage(ByVal hmap As clsHanMap, ByVal faces As Integer())
        ' Renders the chosen pages and faces at the settings' DPI into one bitmap and writes each
        ' as an image file, optionally numbering, merging into a multi-page TIFF and opening the
        ' results. A zero page size or an empty ImageFileName ends the call silently.
        Dim sz As Size = HanRectPixel(mhan_info.Dpi).Size
        If sz.IsEmpty Then
            Return
        End If
        If mhan_info.ImageFileName.Length = 0 Then
            Return
        End If
        Dim outfile_base As String = ""
        Dim outfile_numform As String = ""
        Dim outfile_tiffmulti As Boolean = False
        Dim flist As List(Of String) = New List(Of String)
        Dim startpage As Integer = 1
        Dim endpage As Integer = 1
        With mhan_info
            ' Without merge data the user is asked whether to continue; on Yes only page 0 is
            ' rendered, drawn with the pattern's own content in every slot.
            If hmap Is Nothing Then
                If MsgBox(clsMessage.Text( _
                        "有効な差し込みデータがありません\n差込無しで出力しますか", True), _
                          MsgBoxStyle.Information Or MsgBoxStyle.YesNo) <> _
                    MsgBoxResult.Yes Then
                    Return
                End If
                startpage = 0
                endpage = 0
            ' A start of 0 or less selects every page of the map.
            ElseIf .StartPageIndex <= 0 Then
                startpage = 0
                endpage = hmap.PageCount - 1
            Else
                ' Start and end are 1-based in the settings and turned 0-based here. Example with
                ' 10 pages: start 3, end 20 gives pages 2 to 9; start 3, end 0 falls into the
                ' end-below-start case and renders only page 2.
                If .StartPageIndex > hmap.PageCount Then
                    MsgBox(clsMessage.Text("開始ページが版のページ数を超過しています"), _
                           MsgBoxStyle.Critical)
                    Return
                End If
                startpage = .StartPageIndex - 1
                If .EndPageIndex > hmap.PageCount Then
                    endpage = hmap.PageCount - 1
                ElseIf .EndPageIndex < .StartPageIndex Then
                    endpage = startpage
                Else
                    endpage = .EndPageIndex - 1
                End If
            End If
            ' Multi-page merging is enabled only when the file extension maps to the TIFF format;
            ' other formats ignore TiffMultiPage.
            If .TiffMultiPage Then
                If modImage.ImageExtToFormat(.ImageFileName) Is ImageFormat.Tiff Then
                    outfile_tiffmulti = True
                End If
            End If
            outfile_base = .ImageFileName
            ' Builds a composite format with as many zero digits as requested. Example: 3 digits
            ' gives "_{0:000}", so page index 4 is numbered "_005".
            If .ImageFileNumberDigit > 0 Then
                outfile_numform = "_{0:" & New String("0"c, .ImageFileNumberDigit) & "}"
            Else
                outfile_numform = ""
            End If
            ' One bitmap and one Graphics serve every page and face; each pass clears it to white,
            ' and HanPrint clears it again with BackColor.
            Using bmp As New Bitmap(sz.Width, sz.Height, .PixelFormat)
                bmp.SetResolution(.Dpi.Width, .Dpi.Height)
                ' The page and bound rectangles are converted with clsPrinter.PixelToInch so that
                ' HanPrint, which converts e.PageBounds back with InchToPixel, recovers the pixel
                ' page rectangle this bitmap was sized from.
                Dim nb As Rectangle = clsPrinter.PixelToInch(.Dpi, HanRectPixel(.Dpi))
                Dim ob As Rectangle = clsPrinter.PixelToInch(.Dpi, HanBoundPixel(.Dpi))
                Using g As Graphics = Graphics.FromImage(bmp)
                    Dim evp As PrintPageEventArgs = _
                        New PrintPageEventArgs(g, ob, nb, New Printing.PageSettings)
                    ' Pages whose map entry is not marked are skipped entirely; without a map
                    ' nothing is skipped.
                    For page As Integer = startpage To endpage
                        If Not hmap Is Nothing Then
                            If hmap.MapPages(page).Mark = False Then
                                Continue For
                            End If
                        End If
                        For Each face As Integer In faces
                            g.Clear(Color.White)
                            Dim ea As clsHanSheetImageEventArg = _
                                New clsHanSheetImageEventArg(startpage, endpage, page, face)
                            ' Cancel set during this first raise is kept in ea and only acted on
                            ' after the file for this face has been written.
                            RaiseEvent OutputImageEvent(Me, ea)
                            HanPrint(evp, page, face, hmap)
                            If Not hmap Is Nothing Then
                                With hmap
                                    ' Merge fields in ImageFileName are substituted from the
                                    ' current page's import row, so each page can get its own file
                                    ' name; without a map the plain ImageFileName is used for
                                    ' every page.
                                    outfile_base = _
                                        .ReplaceImportItem(.PageImportRow, mhan_info.ImageFileName)
                                    ' Every '/' in the whole path is widened before the directory
                                    ' is split off, so only backslashes still separate folders;
                                    ' for a rooted path only the file-name part then has its
                                    ' invalid characters widened, leaving the drive and folders
                                    ' intact.
                                    If mhan_info.ImportSaveNameToWide Then
                                        outfile_base = _
                                            outfile_base.Replace("/", "／")
                                        If clsFileName.IsPathRooted(outfile_base) Then
                                            Dim dir As String = _
                                                clsFileName.GetDirectoryName(outfile_base, "")
                                            Dim file As String = _
                                                clsFileName.GetFileName(outfile_base, "")
                                            outfile_base = _
                                                IO.Path.Combine(dir, clsFileName.ReplaceInvalidCharToWide(file))
                                        Else
                                            outfile_base = _
                                                clsFileName.ReplaceInvalidCharToWide(outfile_base)
                                        End If
                                    End If
                                End With
                            End If
                            ' output_image_file has already shown its own message; the exception
                            ' then abandons the remaining pages, and the Using blocks dispose the
                            ' Graphics and bitmap.
                            If Not output_image_file(outfile_base, bmp) Then
                                Throw New Exception( _
                                    String.Format(clsMessage.Text( _
                                    "画像ファイルを作成できませんでした - {0}"), outfile_base))
                            End If
                            ea.FileName = outfile_base
                            ' Numbering applies only when the range holds more than one page or
                            ' more than one face is requested; otherwise each write goes to the
                            ' same name, and output_image_file deletes the previous file before
                            ' saving.
                            If outfile_numform.Length > 0 Then
                                If startpage < endpage OrElse faces.Count > 1 Then
                                    ' Example: out.tif, 3 digits, page index 4, face 1 of two
                                    ' faces gives out_005(2).tif; with one face the "(n)" part is
                                    ' omitted.
                                    Dim numsuffix As String = String.Format(outfile_numform, page + 1) & _
                                    If(faces.Count > 1, String.Format("({0:0})", face + 1), "")
                                    Dim numform As String = IO.Path.Combine(clsFileName.GetDirectoryName(outfile_base, ""), _
                                    clsFileName.GetFileNameWithoutExtension(outfile_base, "") & numsuffix) & _
                                    clsFileName.GetExtension(outfile_base, "")
                                    ' The file is first written under the base name and then
                                    ' renamed; an existing target is removed first. Any failure
                                    ' here is swallowed, so that file is left out of flist while
                                    ' ea.FileName still reports the numbered name.
                                    Try
                                        IO.File.Delete(numform)
                                        IO.File.Move(outfile_base, numform)
                                        flist.Add(numform)
                                    Catch e As Exception
                                    End Try
                                    ea.FileName = numform
                                End If
                            End If
                            ' DoEvents lets the window process input, such as a cancel control
                            ' that sets Cancel, between files of a long run.
                            System.Windows.Forms.Application.DoEvents()
                            RaiseEvent OutputImageEvent(Me, ea)
                            ' Cancelling throws, so pages already written stay on disk and no
                            ' multi-page merge or preview takes place.
                            If ea.Cancel Then
                                Throw New Exception(clsMessage.Text("画像出力中止"))
                            End If
                            ' The extra BMP is skipped for multi-page TIFF. Only the extension
                            ' changes, so a_001.tif is joined by a_001.bmp. The same bitmap and
                            ' the same black and white setting are used.
                            If outfile_tiffmulti = False AndAlso _
                                .TiffAndBmp AndAlso _
                                ea.FileName.ToUpper.Contains(".TIF") Then
                                ' The BMP copy is written from the same bitmap but is not added to
                                ' flist, so it is neither merged, deleted after merging nor opened
                                ' for preview.
                                ea.FileName = _
                                    IO.Path.ChangeExtension(ea.FileName, ".bmp")
                                If Not output_image_file(ea.FileName, bmp) Then
                                    Throw New Exception( _
                                        String.Format(clsMessage.Text( _
                                        "画像ファイルを作成できませんでした - {0}"), ea.FileName))
                                End If
                                RaiseEvent OutputImageEvent(Me, ea)
                            End If
                        Next
                    Next
                End Using
            End Using
            ' Merging needs at least two numbered page files, so it never happens when numbering
            ' is off; the pages are combined at 1 bit per pixel for TiffBW and 24 otherwise, under
            ' the last base name computed.
            If flist.Count > 1 Then
                If outfile_tiffmulti Then
                    modImage.ImageTiffMultiPage(outfile_base, flist, If(.TiffBW, 1, 24))
                    For Each pgfile As String In flist
                        Try
                            IO.File.Delete(pgfile)
                        Catch e As Exception
                        End Try
                    Next
                    ' Clearing the list makes the preview step below open the merged file rather
                    ' than the deleted single pages.
                    flist.Clear()
                End If
            End If
            ' Each resulting path is handed to Process.Start; with no numbered files only the last
            ' base name is opened.
            If .FilePreview Then
                If flist.Count = 0 Then
                    System.Diagnostics.Process.Start(outfile_base)
                Else
                    For Each f As String In flist
                        System.Diagnostics.Process.Start(f)
                    Next
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' bmp tiffファイル出力
    ''' </summary>
    ''' <param name="fn"></param>
    ''' <param name="bmp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function output_image_file( _
                ByVal fn As String, ByVal bmp As Bitmap) As Boolean
        ' Saves the bitmap under fn in the format chosen by its extension, returning False without
        ' a message when the extension maps to no format and False with a message when saving
        ' throws.
        Dim success As Boolean = False
        With mhan_info
            Dim fmt As Imaging.ImageFormat
            fmt = modImage.ImageExtToFormat(fn)
            If Not fmt Is Nothing Then
                Try
                    ' The old file is removed first so that a failed save does not leave the
                    ' previous run's image in place under the same name.
                    IO.File.Delete(fn)
                    Dim img As Image = bmp
                    ' The two-level conversion with threshold and compression applies only to TIFF
                    ' and BMP; other formats are saved in colour even when TiffBW is on.
                    If .TiffBW Then
                        If fmt Is Imaging.ImageFormat.Tiff OrElse _
                            fmt Is Imaging.ImageFormat.Bmp Then
                            ' TiffCompression's numbers are cast straight to EncoderValue, so the
                            ' enTiffCompression members must keep the same numeric values as their
                            ' EncoderValue counterparts.
                            modImage.ImageSaveBW(fn, fmt, img, .TiffBwThreshold, _
                                             CType(.TiffCompression, _
                                                  Imaging.EncoderValue))
                        Else
                            img.Save(fn, fmt)
                        End If
                    Else
                        img.Save(fn, fmt)
                    End If
                    success = True
                Catch e As Exception
                    MsgBox(String.Format( _
                        clsMessage.Text("画像ファイルに保存できません - {0}\n{1}", True), _
                        fn, e.Message), _
                           MsgBoxStyle.Critical)
                End Try
            End If
        End With
        Return success
    End Function
    ''' <summary>
    ''' プレビュー画像を生成
    ''' </summary>
    ''' <param name="page"></param>
    ''' <param name="hmap"></param>
    ''' <param name="preview_dpi"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MakePreview(ByVal page As Integer, _
                       ByVal hmap As clsHanMap, ByVal preview_dpi As Single) As Image

        ' Renders one page at the given DPI using face -1, so LabelPreviewFace decides what is
        ' shown. Returns Nothing when the page size is zero; the returned Bitmap is not disposed
        ' here and belongs to the caller.
        Dim prdpi As New SizeF(preview_dpi, preview_dpi)
        Dim sz As Size = HanRectPixel(prdpi).Size
        If sz.IsEmpty Then
            Return Nothing
        End If
        Dim lprev As Bitmap
        lprev = New Bitmap(sz.Width, sz.Height, mhan_info.PixelFormat)
        lprev.SetResolution(prdpi.Width, prdpi.Height)
        Dim nb, ob As Rectangle
        nb = clsPrinter.PixelToInch(prdpi, HanRectPixel(prdpi))
        ob = clsPrinter.PixelToInch(prdpi, HanBoundPixel(prdpi))
        Using g As Graphics = Graphics.FromImage(lprev)
            Dim ev As PrintPageEventArgs = _
                New PrintPageEventArgs(g, ob, nb, New Printing.PageSettings)
            ' Face -1 also leaves the face name empty and makes HanPrint skip slots whose preview
            ' face is neither front nor rear when a map is given.
            HanPrint(ev, page, -1, hmap)
        End Using
        Return lprev
    End Function
    ''' <summary>
    ''' レイアウト描画
    ''' </summary>
    ''' <param name="e">印刷描画イベント引数</param>
    ''' <param name="page">版のページ</param>
    ''' <param name="face">パターンの面 0-表, 1-裏, -1-プレビュー用</param>
    ''' <param name="hmap">レイアウトﾏｯﾌﾟ</param>
    ''' <param name="labelsave">データ保存をおこなう</param>
    ''' <remarks></remarks>
    Public Sub HanPrint(ByVal e As PrintPageEventArgs, ByVal page As Integer, ByVal face As Integer, ByVal hmap As clsHanMap, Optional ByVal labelsave As Boolean = False)
        ' Draws one full sheet onto e.Graphics: clears the page, loads the pattern, fills every
        ' slot with the pattern or merged record, places the slots, then adds the header and trim
        ' marks on top and collects errors. Pixel sizes follow the Graphics object's own DPI, so
        ' the same code serves printers and bitmaps.
        Dim g As Graphics = e.Graphics
        Dim dpi As New SizeF(g.DpiX, g.DpiY)
        ' PageBounds arrives in printer units and is converted to device pixels; all slot
        ' positions and marks are computed relative to this rectangle.
        Dim pbound As Rectangle = clsPrinter.InchToPixel(dpi, e.PageBounds)
        Dim hbound As Rectangle = HanBoundPixel(dpi)
        Dim prntface As Integer = 0
        Try
            GC.Collect()
        Catch ex As Exception
        End Try
        g.Clear(mhan_info.BackColor)
        If Not hmap Is Nothing Then
            ' PageIndex must be set before any slot is imported, because LabelImport and the
            ' header placeholders read the current page from the map.
            hmap.PageIndex = page
            ' Choose is 1-based, so face + 2 maps -1 to the empty name and 0, 1 and 2 to the
            ' front, rear and title names.
            hmap.PageFaceName = _
                clsMessage.Text(Choose(face + 2, "", "表", "裏", "タイトル").ToString)
        End If
        ' A fresh label is loaded for every call, so merged values written into it on one page
        ' cannot carry over to the next call.
        Using lbl As clsLabel = New clsLabel(mhan_info.LabelSize, Color.White, 2)
            If mhan_info.LabelFullName.Length > 0 Then
                lbl.LoadAll(mhan_info.LabelFullName, "", False, False)
                Select Case face
                    Case arySide.Front, arySide.Rear, arySide.Title
                        prntface = mhan_info.LabelPrintFace(face)
                    Case Else
                        prntface = mhan_info.LabelPreviewFace
                End Select
                ' A face number beyond the pattern's face count falls back to face 0.
                If prntface >= lbl.LabelFaceCount Then
                    prntface = 0
                End If
            End If
            ' ctlLayout lays the label out at the drawing DPI, so its LayoutBounds are already in
            ' pixels of the target Graphics.
            Using lctl As New ctlLayout(lbl, prntface, dpi)
                With lctl
                    .Info.SmoothingMode = .Label.PrinterInfo.SmoothingMode
                    .Info.TextRenderingHint = .Label.PrinterInfo.TextRenderingHint
                    Dim pL As clsLabel.clsLabelInfo = .Label.LabelInfo
                    Dim lbound As Rectangle = .LayoutBounds
                    ' Indexed as (row, column); filled in the slot loop and consumed by the trim
                    ' mark drawing. With an empty grid both bounds are -1, giving an array with no
                    ' elements.
                    Dim mrect As Rectangle(,) = _
                        New Rectangle(mhan_count.Height - 1, _
                                      mhan_count.Width - 1) {}
                    Dim item_size As Size
                    ' The slot bitmap and the slot spacing use the provisional size when the
                    ' override is on, and otherwise the pattern's own laid-out size; the rectangle
                    ' recorded for each slot always uses lbound's size.
                    If mhan_info.LabelSizeOverride Then
                        item_size = clsPrinter.MmToPixel(dpi, _
                                                         mhan_info.LabelSize)
                    Else
                        item_size = lbound.Size
                    End If
                    ' One bitmap is reused for every slot, which lets slots that are not redrawn
                    ' repeat the previous slot's image.
                    Using image As Bitmap = New Bitmap(item_size.Width, item_size.Height, mhan_info.PixelFormat)
                        image.SetResolution(dpi.Width, dpi.Height)
                        Using ig As Graphics = Graphics.FromImage(image)
                            Dim dflag As clsLayoutField.enDrawFlag
                            dflag = clsLayoutField.enDrawFlag.AntiAlias Or _
                                clsLayoutField.enDrawFlag.Draw Or _
                                clsLayoutField.enDrawFlag.Escape Or _
                                clsLayoutField.enDrawFlag.Grid Or _
                                clsLayoutField.enDrawFlag.MeasureString
                            ' rowgap carries both regular gaps and colgap both centre gaps,
                            ' matching the gap and cgap parameters of label_position.
                            Dim rowgap As Size = clsPrinter.MmToPixel(dpi, _
                                                                      mhan_gap)
                            Dim colgap As Size = clsPrinter.MmToPixel(dpi, _
                                                                      mhan_cgap)
                            Dim pos As Point
                            ' Number of slots on all earlier pages; it is used only to decide
                            ' which slots show the finished-count label in Pattern20 mode.
                            Dim base_index As Integer = _
                                page * (mhan_count.Width * mhan_count.Height)
                            For index As Integer = 0 To _
                                (mhan_count.Width * mhan_count.Height - 1)
                                ' flg_import decides whether the slot bitmap is redrawn. Without a
                                ' map every slot is drawn from the plain pattern; with Pattern10
                                ' only slot 0 is imported and the rest repeat its bitmap.
                                Dim flg_import As Boolean = False
                                If hmap Is Nothing Then
                                    flg_import = True
                                Else
                                    If index > 0 AndAlso _
                                        mhan_info.HanStyle = clsHanSheetInfo.enHanStyle.Pattern10 Then
                                        flg_import = False
                                    Else
                                        ' Setting ItemIndex moves the map to the record for this
                                        ' slot; LabelImportFace then returns that record's face
                                        ' choice per side, or Nothing when there is none.
                                        hmap.ItemIndex = index
                                        Dim face_item As Integer() = _
                                            hmap.LabelImportFace()
                                        Select Case face
                                            Case arySide.Front, arySide.Rear
                                                If Not face_item Is Nothing Then
                                                    prntface = face_item(face)
                                                End If
                                            ' For preview with a map, slots are drawn only when
                                            ' the preview face is front or rear; any other value
                                            ' skips the slot entirely, leaving its mrect entry
                                            ' empty and drawing no image there.
                                            Case arySide.Preview
                                                Select Case mhan_info.LabelPreviewFace
                                                    Case arySide.Front, arySide.Rear
                                                    Case Else
                                                        Continue For
                                                End Select
                                                If Not face_item Is Nothing Then
                                                    prntface = face_item(mhan_info.LabelPreviewFace)
                                                End If
                                        End Select
                                        ' The slot is filled only if the map still reports this
                                        ' page after moving to the slot and the import succeeds;
                                        ' the active face and DPI are reset because the imported
                                        ' content can change the face, and lbound is refreshed to
                                        ' match.
                                        If hmap.PageIndex = page AndAlso _
                                            hmap.LabelImport(lbl, prntface) Then
                                            With lctl
                                                .ActiveFaceIndex = prntface
                                                .LayoutDPI = dpi
                                                lbound = .LayoutBounds
                                            End With
                                            flg_import = True
                                        Else
                                            ' A slot with no record is cleared to the pattern's
                                            ' back colour and still drawn, so it prints as a blank
                                            ' pattern.
                                            ig.Clear(pL.BackColor)
                                        End If
                                    End If
                                End If
                                If flg_import Then
                                    With lctl
                                        g.SmoothingMode = .Info.SmoothingMode
                                        g.TextRenderingHint = .Info.TextRenderingHint
                                        ' The slot Graphics is reset and cleared before each draw
                                        ' so that transforms and pixels from the previous slot do
                                        ' not show through.
                                        ig.ResetTransform()
                                        ig.Clear(pL.BackColor)
                                        ig.SmoothingMode = .Info.SmoothingMode
                                        ig.TextRenderingHint = .Info.TextRenderingHint
                                        ' Grid and guide layers are always hidden on output; the
                                        ' background image and its mask share one setting, and the
                                        ' four layout layers follow their own flags.
                                        lctl(clsLabel.enLayer.BackGroundImage).Visible = _
                                                mhan_info.LabelBgImageVisible
                                        lctl(clsLabel.enLayer.BackGroundMask).Visible = _
                                                mhan_info.LabelBgImageVisible
                                        lctl(clsLabel.enLayer.Grid).Visible = False
                                        lctl(clsLabel.enLayer.Guide).Visible = False
                                        lctl(clsLabel.enLayer.Layout).Visible = _
                                                mhan_info.LabelLayer1Visible
                                        lctl(clsLabel.enLayer.Layout2).Visible = _
                                                mhan_info.LabelLayer2Visible
                                        lctl(clsLabel.enLayer.Layout3).Visible = _
                                                mhan_info.LabelLayer3Visible
                                        lctl(clsLabel.enLayer.Layout4).Visible = _
                                                mhan_info.LabelLayer4Visible
                                        ' LayerSetup must run before LayerDraw with the same
                                        ' bounds and flags.
                                        .LayerSetup(lbound, dflag)
                                        .LayerDraw(ig, lbound, dflag)
                                    End With
                                End If
                                Dim ppos As Point
                                label_position(face, pbound, _
                                               item_size, rowgap, colgap, _
                                               index, ppos, pos)
                                ' The recorded rectangle starts at the computed position but takes
                                ' the laid-out size, so trim marks and outlines follow lbound even
                                ' when the provisional size sets the spacing.
                                Dim pt As Rectangle = New Rectangle(pos, lbound.Size)
                                mrect(ppos.Y, ppos.X) = pt
                                ' Clears any rotation left from the previous slot before this slot
                                ' is placed.
                                g.ResetTransform()
                                Dim pdir As clsHanSheetInfo.enHanLabelDirection
                                Dim pmir As clsHanSheetInfo.enHanLabelMirror
                                ' Only face 1 uses the rear settings; front, title and preview
                                ' (-1) all use the face 0 direction and mirror.
                                If face = 1 Then
                                    pdir = mhan_info.LabelDirectionFace1
                                    pmir = mhan_info.LabelMirrorFace1
                                Else
                                    pdir = mhan_info.LabelDirectionFace0
                                    pmir = mhan_info.LabelMirrorFace0
                                End If
                                Select Case pmir
                                    Case clsHanSheetInfo.enHanLabelMirror.Mirror1
                                        ' RotateFlip changes the slot bitmap itself, not a copy,
                                        ' so a slot that reuses the last drawing is not flipped again.
                                        If flg_import Then image.RotateFlip(RotateFlipType.RotateNoneFlipX)
                                    ' No flip for the normal mirror setting.
                                    Case Else
                                End Select
                                ' Any direction other than Dir0 rotates the slot by 180 degrees in
                                ' place. Example: slot at (100,200) sized 300x150 moves the origin
                                ' to (400,350) and rotates, so the image drawn at (0,0) covers
                                ' back to (100,200).
                                Select Case pdir
                                    Case clsHanSheetInfo.enHanLabelDirection.Dir0
                                        g.DrawImageUnscaled(image, pt.Left, pt.Top)
                                    Case Else
                                        g.TranslateTransform(pt.Right, pt.Bottom)
                                        g.RotateTransform(180.0F)
                                        g.DrawImageUnscaled(image, 0, 0)
                                End Select
                                With mhan_info
                                    ' The transform is reset first because the rotation from an
                                    ' inverted slot would otherwise also rotate the outline;
                                    ' lbound is drawn relative to the slot's top-left corner.
                                    If .LabelOutlineVisible Then
                                        g.ResetTransform()
                                        g.TranslateTransform(pt.X, pt.Y)
                                        Using pen As Pen = New Pen(Color.Black)
                                            g.DrawRectangle(pen, lbound)
                                        End Using
                                    End If
                                    If .LabelCountVisible Then
                                        Dim flg_draw As Boolean = True
                                        ' Pattern10 never shows the count. Pattern20 shows it only
                                        ' when HanFixCount is non-zero and the slot's overall
                                        ' number is a multiple of it; the integer Mod result is
                                        ' read as a Boolean, so any remainder hides it. Example:
                                        ' HanFixCount 5, 12 slots per page, page 1, index 3 gives
                                        ' 15 Mod 5 = 0, so it is drawn.
                                        Select Case .HanStyle
                                            Case clsHanSheetInfo.enHanStyle.Pattern10
                                                flg_draw = False
                                            Case clsHanSheetInfo.enHanStyle.Pattern20
                                                If .HanFixCount = 0 OrElse _
                                                    (base_index + index) Mod .HanFixCount Then
                                                    flg_draw = False
                                                End If
                                        End Select
                                        If flg_draw AndAlso Not hmap Is Nothing AndAlso hmap.LabelImportCount > 0 Then
                                            g.ResetTransform()
                                            g.TranslateTransform(pt.X, pt.Y)
                                            Dim ntext As String
                                            ' The count is shown as "<n>", centred over the slot
                                            ' width plus the X offset, and raised by its own text
                                            ' height so it sits just above the slot's top edge
                                            ' plus the Y offset.
                                            ntext = "<" & hmap.LabelImportCount.ToString & ">"
                                            Dim fsize As SizeF
                                            fsize = g.MeasureString(ntext, .HeaderFont)
                                            Dim offset As PointF = _
                                                clsPrinter.MmToPixel(dpi, .LabelCountOffset)
                                            Dim pos_x As Single
                                            pos_x = (lbound.Width - fsize.Width) / 2 + _
                                                    offset.X
                                            Dim pos_y As Single = _
                                                -fsize.Height + offset.Y
                                            g.DrawString(ntext, .HeaderFont, Brushes.Black, _
                                                         pos_x, pos_y)
                                        End If
                                    End If
                                End With
                                'データの保存を行う
                                Dim label_save_name As String = ""
                                ' Saving happens for every slot, including slots that reuse the
                                ' previous bitmap; mprint_cancel is passed along and can be set by
                                ' the save.
                                If labelsave Then
                                    If Not hmap Is Nothing Then
                                        hmap.LabelImportSave(lbl, label_save_name, mprint_cancel)
                                    End If
                                End If
                            Next
                        End Using
                        ' Header and marks are drawn after all slots so they lie on top of the
                        ' slot images.
                        layout_header(g, pbound, mrect, hmap)
                        layout_trim_mark(g, pbound, mrect, hmap)
                    End Using
                End With
            End Using
            ' The sheet's error list is rebuilt on every call from the label's and the map's
            ' lists, and both sources are emptied so the same errors are not copied again next
            ' time.
            mhan_info.ErrorListClear()
            If lbl.ErrorList.Count > 0 Then
                mhan_info.ErrorList.AddRange(lbl.ErrorList)
                lbl.ErrorListClear()
            End If
            If Not hmap Is Nothing Then
                If hmap.ErrorList.Count > 0 Then
                    mhan_info.ErrorList.AddRange(hmap.ErrorList)
                    hmap.ErrorListClear()
                End If
            End If
            ' When enabled, the error dialog is shown modally during drawing, once for every page
            ' that produced errors.
            If mhan_info.ErrorListEnable Then
                If mhan_info.ErrorList.Count > 0 Then
                    Dim fe As frmLabelError = New frmLabelError
                    With fe
                        .HanInfo = mhan_info
                        .ShowDialog()
                    End With
                End If
            End If
        End Using
    End Sub
    ''' <summary>
    ''' ラベルのデータを保存する
    ''' </summary>
    ''' <param name="page"></param>
    ''' <param name="hmap"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HanSaveImport(ByVal page As Integer, ByVal hmap As clsHanMap) As Integer
        ' Imports and saves the data of each slot on one page without drawing, returning how many
        ' saves succeeded; the loop stops early once a save sets mprint_cancel, which is reset at
        ' the start.
        Dim count As Integer = 0
        Using lbl As clsLabel = New clsLabel(mhan_info.LabelSize, Color.White, 2)
            hmap.PageIndex = page
            mprint_cancel = False
            For pos As Integer = 0 To (mhan_count.Width * mhan_count.Height - 1)
                If mprint_cancel Then
                    Exit For
                End If
                hmap.ItemIndex = pos
                If hmap.PageIndex = page Then
                    ' The preview face value -1 is passed as the face for the import, as HanPrint
                    ' does for previews.
                    If hmap.LabelImport(lbl, arySide.Preview) Then
                        Dim label_save_name As String = ""
                        If hmap.LabelImportSave(lbl, label_save_name, mprint_cancel) Then
                            count += 1
                        End If
                    End If
                End If
            Next
            ' Label errors go to the map's list here, not to the sheet's list, so they surface on
            ' the next HanPrint that copies the map's errors.
            If lbl.ErrorList.Count > 0 Then
                hmap.ErrorListAddRange(lbl.ErrorList)
            End If
        End Using
        Return count
    End Function
#Region "ユーティリティ"
    ''' <summary>
    ''' Full page size in pixels at the given DPI, placed at the origin; OutputImage and MakePreview
    ''' size their bitmaps from it and return early when it is empty.
    ''' </summary>
    Public Function HanRectPixel(ByVal dpi As SizeF) As Rectangle
        Dim pgrc As Rectangle = Rectangle.Empty
        pgrc.Size = clsPrinter.MmToPixel(dpi, mhan_info.SizeInfo.Size)
        Return pgrc
    End Function
    ''' <summary>
    ''' The cached layout bound converted to pixels, so it reflects the last HanLayout call,
    ''' including automatic centring.
    ''' </summary>
    Public Function HanBoundPixel(ByVal dpi As SizeF) As Rectangle
        Return clsPrinter.MmToPixel(dpi, mhan_bound)
    End Function
    ''' <summary>
    ''' Converts the packed margins, whose Width and Height hold the right and bottom margins rather
    ''' than a size.
    ''' </summary>
    Public Function MarginePixel(ByVal dpi As SizeF) As Rectangle
        Return clsPrinter.MmToPixel(dpi, mhan_info.Margine)
    End Function
    ''' <summary>
    ''' Slots per page; zero when HanLayout found no fit or was not run.
    ''' </summary>
    Public Function HanLabelCount() As Integer
        Return mhan_count.Width * mhan_count.Height
    End Function
#End Region
#Region "グループヘッダ"
    ''' <summary>
    ''' ヘッダーの出力
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="prect"></param>
    ''' <param name="mrect"></param>
    ''' <remarks></remarks>
    Private Sub layout_header(ByVal g As Graphics, _
            ByVal prect As Rectangle, _
            ByVal mrect As Rectangle(,), _
            ByVal hmap As clsHanMap)

        ' Fills up to four header texts, substitutes merge fields and placeholders, and draws them
        ' at the four page corners inset by the header margins; nothing is drawn when HeaderStyle
        ' is No.
        g.ResetTransform()
        With mhan_info
            If .HeaderStyle <> clsHanSheetInfo.enHeaderStyle.No Then
                Dim hbrush As SolidBrush
                Dim ftext As String() = New String() {"", "", "", ""}
                Dim flist_pos As Integer = 0
                ' Merge fields are substituted first from the current page's row, so data values
                ' can themselves contain %PAGE% and similar placeholders. Texts beyond the fourth
                ' are ignored, and missing ones stay empty.
                For Each s As String In .HeaderFormatText
                    If hmap Is Nothing Then
                    Else
                        With hmap
                            s = _
                                .ReplaceImportItem(.PageImportRow, s)
                        End With
                    End If
                    ftext(flist_pos) = s
                    flist_pos += 1
                    If flist_pos >= ftext.Length Then Exit For
                Next
                For flist_pos = 0 To ftext.Length - 1
                    Dim strng As String = ftext(flist_pos)
                    ' Without a map the page, count, face and print placeholders become empty.
                    ' %PAGE% does not match inside %PAGECOUNT%, nor %PRINT% inside %PRINTCOUNT%,
                    ' because the closing % must follow directly.
                    If hmap Is Nothing Then
                        strng = strng.Replace("%PAGE%", "")
                        strng = strng.Replace("%PAGECOUNT%", "")
                        strng = strng.Replace("%FACE%", "")
                        strng = strng.Replace("%PRINT%", "")
                        strng = strng.Replace("%PRINTCOUNT%", "")
                    Else
                        With hmap
                            strng = _
                                    strng.Replace("%PAGE%", CStr( _
                                                  Format(.PageIndex + 1, "0"))).Replace( _
                                    "%PAGECOUNT%", .PageCount.ToString)
                            strng = strng.Replace("%FACE%", .PageFaceName)
                            strng = strng.Replace( _
                                    "%PRINT%", .PageFinishedCount.ToString)
                            strng = strng.Replace( _
                                    "%PRINTCOUNT%", .PagePrintCount.ToString)
                        End With
                    End If
                    strng = strng.Replace("%SHEET%", mhan_info.HanFile)
                    strng = strng.Replace("%PATTERN%", mhan_info.LabelFullName)
                    strng = strng.Replace("%IMPORT%", mhan_info.ImportFileActual)
                    strng = strng.Replace("%TABLE%", mhan_info.ImportTableName)
                    strng = strng.Replace("%DATE%", Now.ToLongDateString)
                    strng = strng.Replace("%TIME%", Now.ToLongTimeString)
                    ' The two characters backslash and n in a setting become a real line break, so
                    ' one header text can span several lines.
                    strng = strng.Replace("\n", vbCrLf)
                    ftext(flist_pos) = strng
                Next
                Dim mx, my As Integer
                ' Header margins are in millimetres and converted per axis with the Graphics DPI.
                mx = clsPrinter.MmToPixel(g.DpiX, mhan_info.HeaderMargineX)
                my = clsPrinter.MmToPixel(g.DpiY, mhan_info.HeaderMargineY)
                Dim lx, tx, by, rx As Single
                lx = prect.Left + mx
                rx = prect.Right - mx
                tx = prect.Top + my
                by = prect.Bottom - my
                ' A fallback font is created and stored in the settings when none is set, so it
                ' then also serves the count labels on later pages.
                If .HeaderFont Is Nothing Then
                    .HeaderFont = New Font(clsMessage.Text("ＭＳ Ｐゴシック"), 9, FontStyle.Regular)
                End If
                hbrush = New SolidBrush(.HeaderColor)
                Dim target_text As String
                Dim target_size As SizeF
                Dim pos_x, pos_y As Single
                target_text = ftext(0)
                target_size = g.MeasureString(target_text, .HeaderFont)
                pos_y = tx
                ' Text 0 goes top left, 1 top right, 2 bottom left and 3 bottom right. Right-hand
                ' texts are placed by their measured width and bottom texts by their measured
                ' height, so multi-line texts grow upward from the bottom margin. Example: right
                ' edge 2480 px, margin 59 px, width 400 px gives x = 2021.
                g.DrawString(target_text, .HeaderFont, hbrush, lx, pos_y)
                target_text = ftext(1)
                target_size = g.MeasureString(target_text, .HeaderFont)
                pos_x = rx - target_size.Width
                pos_y = tx
                g.DrawString(target_text, .HeaderFont, hbrush, pos_x, pos_y)
                target_text = ftext(2)
                target_size = g.MeasureString(target_text, .HeaderFont)
                pos_y = by - target_size.Height
                g.DrawString(target_text, .HeaderFont, hbrush, lx, pos_y)
                target_text = ftext(3)
                target_size = g.MeasureString(target_text, .HeaderFont)
                pos_x = rx - target_size.Width
                pos_y = by - target_size.Height
                g.DrawString(target_text, .HeaderFont, hbrush, pos_x, pos_y)
                hbrush.Dispose()
            End If
        End With

    End Sub
#End Region
#Region "グループトンボ"
    ''' <summary>
    ''' グループのトンボ出力
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="prect"></param>
    ''' <param name="mrect"></param>
    ''' <remarks></remarks>
    Private Sub layout_trim_mark(ByVal g As Graphics, _
                        ByVal prect As Rectangle, _
                        ByVal mrect As Rectangle(,), _
                        ByVal hmap As clsHanMap)

        ' Draws the trim marks chosen by TrimMarkType around the recorded slot rectangles, then
        ' the optional frames around each slot and the optional page centre marks. All lengths are
        ' millimetre settings converted with the Graphics DPI.
        Dim dpi As New SizeF(g.DpiX, g.DpiY)

        Dim max_row As Integer
        Dim max_col As Integer
        ' Rows and columns come from the rectangle array itself, which HanPrint sized from the
        ' slot counts.
        max_row = mrect.GetUpperBound(0) + 1
        max_col = mrect.GetUpperBound(1) + 1
        Dim tm_pen As New Pen(Color.Black)
        g.ResetTransform()
        Select Case mhan_info.TrimMarkType
            ' Types 31 and 32 mark every slot on its own: four corners plus the centre of each
            ' side, so neighbouring slots each get their own marks.
            Case clsHanSheetInfo.enHanTrimMark.Type31, _
                clsHanSheetInfo.enHanTrimMark.Type32
                For r As Integer = 0 To max_row - 1
                    For c As Integer = 0 To max_col - 1
                        draw_tmark(g, tm_pen, mrect(r, c).Left + mrect(r, c).Width \ 2, _
                                   mrect(r, c).Top, 2)
                        draw_corner(g, tm_pen, mrect(r, c).Left, mrect(r, c).Top, 0)
                        draw_tmark(g, tm_pen, mrect(r, c).Left, _
                                   mrect(r, c).Top + mrect(r, c).Height \ 2, 0)
                        draw_corner(g, tm_pen, mrect(r, c).Left, _
                                    mrect(r, c).Bottom, 2)
                        draw_corner(g, tm_pen, mrect(r, c).Right, _
                                    mrect(r, c).Top, 1)
                        draw_tmark(g, tm_pen, mrect(r, c).Right, _
                                   mrect(r, c).Top + mrect(r, c).Height \ 2, 1)
                        draw_corner(g, tm_pen, mrect(r, c).Right, _
                                    mrect(r, c).Bottom, 3)
                        draw_tmark(g, tm_pen, mrect(r, c).Left + mrect(r, c).Width \ 2, _
                                   mrect(r, c).Bottom, 3)
                    Next
                Next

            ' Type 6 draws one rectangle around each slot, enlarged on every side by TrimDistance.
            Case clsHanSheetInfo.enHanTrimMark.Type6
                Dim rc As Rectangle
                For r As Integer = 0 To max_row - 1
                    For c As Integer = 0 To max_col - 1
                        rc = mrect(r, c)
                        Dim mark_offset As Integer = _
                            clsPrinter.MmToPixel(g.DpiX, mhan_info.TrimDistance)
                        rc.Inflate(mark_offset, mark_offset)
                        g.DrawRectangle(tm_pen, rc)
                    Next
                Next
            ' No draws nothing here, though the border and centre marks below still follow their
            ' own settings.
            Case clsHanSheetInfo.enHanTrimMark.No
            ' Every other type marks the grid as a whole: corners only at the four outer corners,
            ' short lines where inner slot edges meet the outer edge, and side-centre marks only
            ' along the outer edges.
            Case Else
                For r As Integer = 0 To max_row - 1
                    For c As Integer = 0 To max_col - 1
                        ' Top row: the first column gets the top-left corner and a left mark, the
                        ' last column the top-right corner and a right mark, and every inner
                        ' column edge gets a vertical line pointing up; with more than one row,
                        ' the bottom of the outer columns gets a horizontal line continuing the
                        ' row boundary outward.
                        If r = 0 Then
                            If c = 0 Then
                                draw_corner(g, tm_pen, mrect(r, c).Left, _
                                            mrect(r, c).Top, 0)
                                draw_tmark(g, tm_pen, mrect(r, c).Left, _
                                           mrect(r, c).Top + mrect(r, c).Height \ 2, 0)
                                If max_row > 1 Then
                                    draw_tline(g, tm_pen, mrect(r, c).Left, _
                                               mrect(r, c).Bottom, 0)
                                End If
                            Else
                                draw_tline(g, tm_pen, mrect(r, c).Left, _
                                           mrect(r, c).Top, 2)
                            End If

                            If c = (max_col - 1) Then
                                draw_corner(g, tm_pen, mrect(r, c).Right, _
                                            mrect(r, c).Top, 1)
                                draw_tmark(g, tm_pen, mrect(r, c).Right, _
                                           mrect(r, c).Top + mrect(r, c).Height \ 2, 1)
                                If max_row > 1 Then
                                    draw_tline(g, tm_pen, mrect(r, c).Right, _
                                               mrect(r, c).Bottom, 1)
                                End If
                            Else
                                draw_tline(g, tm_pen, mrect(r, c).Right, _
                                           mrect(r, c).Top, 2)
                            End If

                            draw_tmark(g, tm_pen, mrect(r, c).Left + mrect(r, c).Width \ 2, _
                                       mrect(r, c).Top, 2)
                        End If
                        ' Bottom row mirrors the top row: lines point down at inner column edges,
                        ' and corners and side marks close the outer corners. A single row runs
                        ' both blocks, so it receives top and bottom marks.
                        If r = (max_row - 1) Then
                            If c = 0 Then
                                If max_row > 1 Then
                                    draw_tline(g, tm_pen, mrect(r, c).Left, _
                                               mrect(r, c).Top, 0)
                                End If
                                draw_tmark(g, tm_pen, mrect(r, c).Left, _
                                           mrect(r, c).Top + mrect(r, c).Height \ 2, 0)
                                draw_corner(g, tm_pen, mrect(r, c).Left, _
                                            mrect(r, c).Bottom, 2)
                            Else
                                draw_tline(g, tm_pen, mrect(r, c).Left, _
                                           mrect(r, c).Bottom, 3)
                            End If

                            If c = (max_col - 1) Then
                                If max_row > 1 Then
                                    draw_tline(g, tm_pen, mrect(r, c).Right, _
                                               mrect(r, c).Top, 1)
                                End If
                                draw_tmark(g, tm_pen, mrect(r, c).Right, _
                                           mrect(r, c).Top + mrect(r, c).Height \ 2, 1)
                                draw_corner(g, tm_pen, mrect(r, c).Right, _
                                            mrect(r, c).Bottom, 3)
                            Else
                                draw_tline(g, tm_pen, mrect(r, c).Right, _
                                           mrect(r, c).Bottom, 3)
                            End If
                            draw_tmark(g, tm_pen, mrect(r, c).Left + mrect(r, c).Width \ 2, _
                                       mrect(r, c).Bottom, 3)
                        End If

                        ' Middle rows only get marks at the left and right outer columns, marking
                        ' both row boundaries and the row centre.
                        If r > 0 AndAlso r < (max_row - 1) Then
                            If c = 0 Then
                                draw_tline(g, tm_pen, mrect(r, c).Left, _
                                           mrect(r, c).Top, 0)
                                draw_tmark(g, tm_pen, mrect(r, c).Left, _
                                           mrect(r, c).Top + mrect(r, c).Height \ 2, 0)
                                draw_tline(g, tm_pen, mrect(r, c).Left, _
                                           mrect(r, c).Bottom, 0)
                            ElseIf c = (max_col - 1) Then
                                draw_tline(g, tm_pen, mrect(r, c).Right, _
                                           mrect(r, c).Top, 1)
                                draw_tmark(g, tm_pen, mrect(r, c).Right, _
                                           mrect(r, c).Top + mrect(r, c).Height \ 2, 1)
                                draw_tline(g, tm_pen, mrect(r, c).Right, _
                                           mrect(r, c).Bottom, 1)
                            End If
                        End If
                    Next
                Next
        End Select
        With mhan_info
            ' The frame is drawn for any mark type whenever the width is positive; its pen width
            ' and distance from the slot are both converted from millimetres.
            If .TrimBorderWidth > 0 Then
                Using cpen As Pen = _
                    New Pen(Color.Black, clsPrinter.MmToPixel(g.DpiX, .TrimBorderWidth))
                    For r As Integer = 0 To max_row - 1
                        For c As Integer = 0 To max_col - 1
                            Dim rc As Rectangle = mrect(r, c)
                            Dim mark_offset As Integer = _
                                clsPrinter.MmToPixel(g.DpiX, mhan_info.TrimBorderOffset)
                            rc.Inflate(mark_offset, mark_offset)
                            g.DrawRectangle(cpen, rc)
                        Next
                    Next
                End Using
            End If
            ' Each centre mark sits at the middle of one page edge, moved inward by the line
            ' length plus TrimCenterOffset. Example at 300 DPI: 5 mm plus 5 mm is about 118 px, so
            ' the top mark sits 118 px below the top edge.
            If .TrimCenter <> clsHanSheetInfo.enHanCenterTrim.No Then
                Dim mx As Single = _
                        clsPrinter.MmToPixel(g.DpiX, mhan_info.TrimLineLength)
                Dim cx As Single = prect.Width / 2
                Dim cy As Single = prect.Height / 2
                Dim cen_offset As Single = clsPrinter.MmToPixel(g.DpiX, .TrimCenterOffset)
                mx += cen_offset
                draw_center(g, tm_pen, cx, mx, 0, 0)
                ' For the Line style the fifth argument is the page edge the line runs to; the top
                ' and left marks run to 0 inside draw_center.
                draw_center(g, tm_pen, cx, prect.Height - mx, prect.Height, 1)
                draw_center(g, tm_pen, mx, cy, 0, 2)
                draw_center(g, tm_pen, prect.Width - mx, cy, prect.Width, 3)
            End If
        End With
        tm_pen.Dispose()
    End Sub
    Private Sub draw_corner(ByVal g As Graphics, ByVal p As Pen, _
                            ByVal x As Single, ByVal y As Single, ByVal corner As Integer)

        ' Corner 0 is top left, 1 top right, 2 bottom left and 3 bottom right; the sign flips
        ' below point every line away from the slot, outward on both axes.
        Dim tx_size As Single = _
            clsPrinter.MmToPixel(g.DpiX, mhan_info.TrimLineLength)
        Dim ty_size As Single = _
            clsPrinter.MmToPixel(g.DpiY, mhan_info.TrimLineLength)
        Dim tx_dist As Single = _
            clsPrinter.MmToPixel(g.DpiX, mhan_info.TrimDistance)
        Dim ty_dist As Single = _
            clsPrinter.MmToPixel(g.DpiY, mhan_info.TrimDistance)

        Select Case corner
            Case 0
                tx_size = -tx_size
                ty_size = -ty_size
                tx_dist = -tx_dist
                ty_dist = -ty_dist
            Case 1
                ty_size = -ty_size
                ty_dist = -ty_dist
            Case 2
                tx_size = -tx_size
                tx_dist = -tx_dist
            Case 3
            Case Else
                Return
        End Select
        Select Case mhan_info.TrimMarkType
            ' Types 21 and 31 draw two L shapes. Lines two and three lie on the slot's edge lines,
            ' running from TrimDistance to TrimDistance plus TrimLineLength beyond the corner;
            ' lines one and four are perpendicular ticks of TrimLineLength at their start. Example
            ' for corner 3 with 2 mm and 5 mm: the vertical line on x runs from y+2 to y+7 mm.
            Case clsHanSheetInfo.enHanTrimMark.Type21, _
                clsHanSheetInfo.enHanTrimMark.Type31
                g.DrawLine(p, x, y + ty_dist, x + tx_size, _
                           y + ty_dist)
                g.DrawLine(p, x, y + ty_dist, x, y + ty_size + ty_dist)

                g.DrawLine(p, x + tx_dist, y, x + tx_size + tx_dist, _
                           y)
                g.DrawLine(p, x + tx_dist, y, x + tx_dist, y + ty_size)
            ' Types 22 and 32 draw the same shapes but stretch the first and fourth lines by
            ' TrimDistance, so each reaches the other L's outer line.
            Case clsHanSheetInfo.enHanTrimMark.Type22, _
                clsHanSheetInfo.enHanTrimMark.Type32
                g.DrawLine(p, x, y + ty_dist, x + tx_size + tx_dist, _
                           y + ty_dist)
                g.DrawLine(p, x, y + ty_dist, x, y + ty_size + ty_dist)

                g.DrawLine(p, x + tx_dist, y, x + tx_size + tx_dist, _
                           y)
                g.DrawLine(p, x + tx_dist, y, x + tx_dist, y + ty_size + ty_dist)
            ' All other types draw a single L whose corner sits TrimDistance outward on both axes.
            Case Else
                g.DrawLine(p, x + tx_dist, y + ty_dist, x + tx_size + tx_dist, _
                           y + ty_dist)
                g.DrawLine(p, x + tx_dist, y + ty_dist, x + tx_dist, _
                           y + ty_size + ty_dist)
        End Select
    End Sub
    Private Sub draw_tmark(ByVal g As Graphics, ByVal p As Pen, _
                            ByVal x As Single, ByVal y As Single, ByVal dir As Integer)

        ' Side-centre marks are drawn only when TrimMarkOption1 is on; corners and lines ignore
        ' it.
        If mhan_info.TrimMarkOption1 = False Then
            Return
        End If

        Dim xpos As Single = x
        Dim ypos As Single = y

        Dim tx_size As Single = _
            clsPrinter.MmToPixel(g.DpiX, mhan_info.TrimLineLength)
        Dim ty_size As Single = _
            clsPrinter.MmToPixel(g.DpiY, mhan_info.TrimLineLength)
        Dim tx_dist As Single = _
            clsPrinter.MmToPixel(g.DpiX, mhan_info.TrimDistance)
        Dim ty_dist As Single = _
            clsPrinter.MmToPixel(g.DpiY, mhan_info.TrimDistance)

        Dim tx_begin, ty_begin As Single
        Dim tx_cross_size As Single = _
            clsPrinter.MmToPixel(g.DpiX, mhan_info.TrimCrossLength)
        Dim ty_cross_size As Single = _
            clsPrinter.MmToPixel(g.DpiY, mhan_info.TrimCrossLength)
        ' The crossbar is TrimLineLength long, half on each side of the main line.
        tx_begin = tx_size / 2
        ty_begin = ty_size / 2

        ' Direction 0 points left, 1 right, 2 up and 3 down. The main line starts TrimDistance
        ' from the slot edge and runs outward for TrimLineLength; the crossbar sits
        ' TrimCrossLength further out from that start, so 0 gives a T at the start and a larger
        ' value a cross along the line.
        Select Case dir
            Case 0
                xpos -= tx_dist
                g.DrawLine(p, xpos, ypos, xpos - tx_size, ypos)
                g.DrawLine(p, xpos - tx_cross_size, ypos - ty_begin, _
                           xpos - tx_cross_size, ypos + ty_begin)
            Case 1
                xpos += tx_dist
                g.DrawLine(p, xpos, ypos, xpos + tx_size, ypos)
                g.DrawLine(p, xpos + tx_cross_size, ypos - ty_begin, _
                           xpos + tx_cross_size, ypos + ty_begin)
            Case 2
                ypos -= ty_dist
                g.DrawLine(p, xpos - tx_begin, ypos - ty_cross_size, _
                           xpos + tx_begin, ypos - ty_cross_size)
                g.DrawLine(p, xpos, ypos, xpos, ypos - ty_size)
            Case 3
                ypos += ty_dist
                g.DrawLine(p, xpos - tx_begin, ypos + ty_cross_size, _
                           xpos + tx_begin, ypos + ty_cross_size)
                g.DrawLine(p, xpos, ypos, xpos, ypos + ty_size)
        End Select
    End Sub
    Private Sub draw_tline(ByVal g As Graphics, _
                           ByVal p As Pen, _
                           ByVal x As Single, ByVal y As Single, ByVal dir As Integer)

        ' Draws a single line pointing outward from an inner slot edge, with the same start
        ' distance, length and direction codes as draw_tmark but without a crossbar.
        Dim xpos As Single = x
        Dim ypos As Single = y

        Dim tx_size As Single = _
            clsPrinter.MmToPixel(g.DpiX, mhan_info.TrimLineLength)
        Dim ty_size As Single = _
            clsPrinter.MmToPixel(g.DpiY, mhan_info.TrimLineLength)
        Dim tx_dist As Single = _
            clsPrinter.MmToPixel(g.DpiX, mhan_info.TrimDistance)
        Dim ty_dist As Single = _
            clsPrinter.MmToPixel(g.DpiY, mhan_info.TrimDistance)

        Select Case dir
            Case 0
                xpos -= tx_dist
                g.DrawLine(p, xpos, ypos, xpos - tx_size, ypos)
            Case 1
                xpos += tx_dist
                g.DrawLine(p, xpos, ypos, xpos + tx_size, ypos)
            Case 2
                ypos -= ty_dist
                g.DrawLine(p, xpos, ypos, xpos, ypos - ty_size)
            Case 3
                ypos += ty_dist
                g.DrawLine(p, xpos, ypos, xpos, ypos + ty_size)
        End Select
    End Sub
    Private Sub draw_center(ByVal g As Graphics, _
                            ByVal p As Pen, _
                            ByVal x As Single, ByVal y As Single, _
                            ByVal m As Single, _
                            ByVal pos As Integer)
        ' Draws one page centre mark at (x, y). Plus draws a cross of total length TrimLineLength;
        ' PlusC adds a circle made by enlarging a 1x1 rectangle by TrimLineLength / 2.5 on each
        ' side; Line draws from the page edge to the point, with m giving the far edge for the
        ' bottom and right marks.
        Dim j As Single
        Dim rc As New RectangleF(x, y, 1, 1)
        Dim tmx As Single = _
            clsPrinter.MmToPixel(g.DpiX, _
                                 mhan_info.TrimLineLength / 2)
        Dim tmy As Single = _
            clsPrinter.MmToPixel(g.DpiY, _
                                 mhan_info.TrimLineLength / 2)
        j = _
            clsPrinter.MmToPixel(g.DpiX, _
                                 mhan_info.TrimLineLength / 2.5F)
        Select Case mhan_info.TrimCenter
            Case clsHanSheetInfo.enHanCenterTrim.Plus
                g.DrawLine(p, x - tmx, y, x + tmx, y)
                g.DrawLine(p, x, y - tmy, x, y + tmy)
            Case clsHanSheetInfo.enHanCenterTrim.PlusC
                rc.Inflate(j, j)
                g.DrawEllipse(p, rc)
                g.DrawLine(p, x - tmx, y, x + tmx, y)
                g.DrawLine(p, x, y - tmy, x, y + tmy)
            Case clsHanSheetInfo.enHanCenterTrim.Line
                Select Case pos
                    Case 0
                        g.DrawLine(p, x, 0, x, y)
                    Case 1
                        g.DrawLine(p, x, y, x, m)
                    Case 2
                        g.DrawLine(p, 0, y, x, y)
                    Case 3
                        g.DrawLine(p, x, y, m, y)
                End Select
        End Select
    End Sub
#End Region
#End Region
#Region "版情報（保存）"
    <TypeConverter(GetType(PropertyDisplayConverter))> _
    Partial Public Class clsHanSheetInfo
        ''' <summary>
        ''' Backing field for HanFile; not saved, and filled by LoadAll and SaveAll.
        ''' </summary>
        Private mfile_name As String
        Private Const CATEGORY_MAP As String = "パターン 割付"
        Private Const CATEGORY_PATTERN As String = "パターン 指定"
        Private Const CATEGORY_MARGINE As String = "版 余白"
        Private Const CATEGORY_IMPORT_DATA As String = "差込 データ"
        Private Const CATEGORY_IMPORT_ITEM As String = "差込 項目"
        Private Const CATEGORY_HAN_LAYOUT As String = "版 展開"
        Private Const CATEGORY_HAN_GUIDE As String = "版 トンボ"
        Private Const CATEGORY_HAN_HEADER As String = "版 ヘッダ－"
        Private Const CATEGORY_HAN_OUTPUT As String = "版 出力"
        Private Const CATEGORY_HAN_IMAGE As String = "版 出力(画像)"
        Private Const CATEGORY_HAN_PRINT As String = "版 出力(プリンター)"
        Private Const CATEGORY_HAN_INFO As String = "版情報"
        <XmlIgnore()> _
        <Browsable(False)> _
        Public Property HanFile() As String
            Get
                Return mfile_name
            End Get
            Set(ByVal Value As String)
                mfile_name = Value
            End Set
        End Property
        ''' <summary>
        ''' Folder of the sheet file, derived from the stored path each time it is asked for.
        ''' </summary>
        Public Function HanDirectory() As String
            Return clsFileName.GetDirectoryName(mfile_name, "")
        End Function
#Region "props　パターン 割付"
        ''' <summary>
        ''' 版に割付されたパターンの縦横件数
        ''' </summary>
        ''' <remarks></remarks>

        '--- ラベル展開方法
        '--- row / col 最大指定件数
        Private mrowcol_auto As Boolean
        '行数
        Private mrow As Integer
        '列数
        Private mcol As Integer
        '--- 間隔指定方法
        Private mgap_auto As Boolean
        '行間隔
        Private mrow_gap As Single
        '列間隔
        Private mcol_gap As Single
        ''' <summary>
        ''' When True, HanLayout places as many slots as fit and ignores Col and Row.
        ''' </summary>
        <Category("パターン 割付")> _
        <Description("縦横に並べる件数をパターンの幅で自動設定するか選択します")> _
        <PropertyDisplayName("縦横配置数")> _
        <b("自動", "手動")> _
        <PropertySortOrder(10)> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        Public Property RowColAuto() As Boolean
            Get
                Return mrowcol_auto
            End Get
            Set(ByVal Value As Boolean)
                mrowcol_auto = Value
            End Set
        End Property
        ''' <summary>
        ''' Requested columns for manual layout; HanLayout limits it to what fits, and an odd value
        ''' removes the horizontal centre gap.
        ''' </summary>
        <Category("パターン 割付")> _
        <Description("横に並べる件数を設定します")> _
        <PropertyDisplayName(" 横配置数")> _
        <PropertySortOrder(11)> _
        Public Property Col() As Integer
            Get
                Return mcol
            End Get
            Set(ByVal Value As Integer)
                mcol = Value
            End Set
        End Property
        <Category("パターン 割付")> _
        <Description("縦に並べる件数を設定します")> _
        <PropertyDisplayName(" 縦配置数")> _
        <PropertySortOrder(12)> _
        Public Property Row() As Integer
            Get
                Return mrow
            End Get
            Set(ByVal Value As Integer)
                mrow = Value
            End Set
        End Property
        ''' <summary>
        ''' When True, HanLayout replaces ColGap and RowGap with spacing that fills the margin
        ''' bound; the stored gap values are left unchanged.
        ''' </summary>
        <Category("パターン 割付")> _
        <b("自動", "手動")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <Description("縦横の件数とマージン指定に基づき間隔を自動設定するか指定します")> _
        <PropertyDisplayName("間隔設定")> _
        Public Property GapAuto() As Boolean
            Get
                Return mgap_auto
            End Get
            Set(ByVal Value As Boolean)
                mgap_auto = Value
            End Set
        End Property
        ''' <summary>
        ''' Horizontal spacing in millimetres between columns, copied into the cached regular gap by
        ''' HanLayout.
        ''' </summary>
        <Category("パターン 割付")> _
        <Description("横の間隔を設定します")> _
        <PropertyDisplayName(" 横間隔(mm)")> _
        <PropertySortOrder(13)> _
        Public Property ColGap() As Single
            Get
                Return mcol_gap
            End Get
            Set(ByVal Value As Single)
                mcol_gap = Value
            End Set
        End Property
        <Category("パターン 割付")> _
        <Description("縦の間隔を設定します")> _
        <PropertyDisplayName(" 縦間隔(mm)")> _
        <PropertySortOrder(14)> _
        Public Property RowGap() As Single
            Get
                Return mrow_gap
            End Get
            Set(ByVal Value As Single)
                mrow_gap = Value
            End Set
        End Property
        ''' <summary>
        ''' パターンマージン推奨時の横間隔追加方法
        ''' </summary>
        ''' <remarks></remarks>
        '列間隔追加
        Private _CenterColGap As Single
        ''' <summary>
        ''' Extra horizontal space in millimetres between the left and right halves of the grid; it
        ''' has effect only when the final column count is even.
        ''' </summary>
        <Category("パターン 割付")> _
        <Description("横の中央間隔増分を設定します（偶数個配置時のみ）")> _
        <PropertyDisplayName(" 横中央間隔＋(mm)")> _
        Public Property CenterColGap() As Single
            Get
                Return _CenterColGap
            End Get
            Set(ByVal Value As Single)
                _CenterColGap = Value
            End Set
        End Property
        '行間隔追加
        Private _CenterRowGap As Single
        <Category("パターン 割付")> _
        <Description("縦の中央間隔増分を設定します（偶数個配置時のみ）")> _
        <PropertyDisplayName(" 縦中央間隔＋(mm)")> _
        Public Property CenterRowGap() As Single
            Get
                Return _CenterRowGap
            End Get
            Set(ByVal Value As Single)
                _CenterRowGap = Value
            End Set
        End Property
        '配置順
        Private mmap_direction As enHanMapDirection()
        ''' <summary>
        ''' Two-entry array saved to the file, index 0 for the front and 1 for the rear;
        ''' label_position reads it directly, and the Face1 and Face2 wrappers below only give the
        ''' property grid single values.
        ''' </summary>
        <Browsable(False)> _
        <Description("配置順序記憶用")> _
        <Category("パターン 割付")> _
        <PropertyDisplayName("配置順")> _
        Public Property MapDirections() As enHanMapDirection()
            Get
                Return mmap_direction
            End Get
            Set(ByVal Value As enHanMapDirection())
                mmap_direction = Value
            End Set
        End Property
        <Category("パターン 割付")> _
        <PropertyDisplayName("表配置順")> _
        <XmlIgnore()> _
        <Description("表面のパターンの配置順序を指定にします")> _
        Public Property MapDirectionFace1() As enHanMapDirection
            Get
                Return mmap_direction(0)
            End Get
            Set(ByVal Value As enHanMapDirection)
                mmap_direction(0) = Value
            End Set
        End Property
        <Description("裏面のパターンの配置順序を指定にします")> _
        <PropertyDisplayName("裏配置順")> _
        <Category("パターン 割付")> _
        <XmlIgnore()> _
        Public Property MapDirectionFace2() As enHanMapDirection
            Get
                Return mmap_direction(1)
            End Get
            Set(ByVal Value As enHanMapDirection)
                mmap_direction(1) = Value
            End Set
        End Property
#End Region
#Region "props 版 余白"
        ''' <summary>
        ''' Margine is saved as one RectangleF; the four wrappers below round to one decimal on
        ''' reading but store the value as typed.
        ''' </summary>
        Private mmargine_auto As Boolean
        Private mmargine As RectangleF
        <Category("版 余白")> _
        <b("自動", "手動")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <PropertyDisplayName("設定")> _
        <Description("周辺の余白（マージン）が自動設定の場合は中央合わせになります")> _
        Public Property MargineAuto() As Boolean
            Get
                Return mmargine_auto
            End Get
            Set(ByVal Value As Boolean)
                mmargine_auto = Value
            End Set
        End Property
        ''' <summary>
        ''' X and Y hold the left and top margins, while Width and Height hold the right and bottom
        ''' margins, not a size.
        ''' </summary>
        <Category("版 余白")> _
        <Description("マージン")> _
        <Browsable(False)> _
        Public Property Margine() As RectangleF
            Get
                Return mmargine
            End Get
            Set(ByVal Value As RectangleF)
                mmargine = Value
            End Set
        End Property
        <Category("版 余白")> _
         <Description("左部分の余白(mm)")> _
        <PropertySortOrder(20)> _
         <XmlIgnore()> <PropertyDisplayName(" 左(mm)")> _
        Public Property MargineLeft() As Single
            Get
                Return _
                    Math.Round(mmargine.Left, 1)
            End Get
            Set(ByVal Value As Single)
                mmargine.X = Value
            End Set
        End Property
        <Category("版 余白")> _
         <Description("上部分の余白(mm)")> _
        <PropertySortOrder(21)> _
         <XmlIgnore()> <PropertyDisplayName(" 上(mm)")> _
        Public Property MargineTop() As Single
            Get
                Return _
                    Math.Round(mmargine.Top, 1)
            End Get
            Set(ByVal Value As Single)
                mmargine.Y = Value
            End Set
        End Property
        <Category("版 余白")> _
         <Description("右部分の余白(mm)")> _
        <PropertySortOrder(22)> _
         <XmlIgnore()> <PropertyDisplayName(" 右(mm)")> _
        Public Property MargineRight() As Single
            Get
                Return _
                    Math.Round(mmargine.Width, 1)
            End Get
            Set(ByVal Value As Single)
                mmargine.Width = Value
            End Set
        End Property
        <Category("版 余白")> _
         <Description("下部分の余白(mm)")> _
        <PropertySortOrder(23)> _
         <XmlIgnore()> <PropertyDisplayName(" 下(mm)")> _
        Public Property MargineBottom() As Single
            Get
                Return _
                    Math.Round(mmargine.Height, 1)
            End Get
            Set(ByVal Value As Single)
                mmargine.Height = Value
            End Set
        End Property
#End Region
#Region "props 版 パターン指定"
        ''' <summary>
        ''' Owned pattern instance; the setter disposes any previous one before storing the new
        ''' value, so callers must not keep using a label after replacing it.
        ''' </summary>
        Private mlabel As clsLabel
        <Category("パターン 指定")> _
        <Browsable(False)> _
        <XmlIgnore()> _
        Public Property Label() As clsLabel
            Get
                Return mlabel
            End Get
            Set(ByVal Value As clsLabel)
                If Not mlabel Is Nothing Then
                    mlabel.Dispose()
                    mlabel = Nothing
                End If
                mlabel = Value
            End Set
        End Property
        Private mlabel_fullname As String
        <Category("パターン 指定")> _
        <Description("パターンファイルのフルパス")> _
        <PropertyFileExtention(clsFileName.enFileType.Pattern)> _
        <PropertyDisplayName("ファイル名")> _
        <Editor(GetType(clsFileNameEditorExt), GetType(Drawing.Design.UITypeEditor))> _
        Public Property LabelFullName() As String
            Get
                Return mlabel_fullname
            End Get
            Set(ByVal Value As String)
                mlabel_fullname = Value
            End Set
        End Property
        <XmlIgnore()> <Browsable(False)> _
        Public Property LabelFace() As Integer
            Get
                Return 0
            End Get
            Set(ByVal Value As Integer)
            End Set
        End Property
        ''' <summary>
        ''' When True, LabelSize drives both the layout calculation and the slot bitmap size even
        ''' when a pattern file has been loaded.
        ''' </summary>
        Private mlabel_size_override As Boolean
        <Category("パターン 指定")> _
        <b("する", "しない")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <Description("強制的に仮サイズを使用して配置計算を行います")> _
        <PropertyDisplayName("仮サイズを使用")> _
        Public Property LabelSizeOverride() As Boolean
            Get
                Return mlabel_size_override
            End Get
            Set(ByVal Value As Boolean)
                mlabel_size_override = Value
            End Set
        End Property
        ''' <summary>
        ''' 仮ラベルサイズ(mm)
        ''' </summary>
        ''' <remarks></remarks>
        Private mlabel_size As SizeF
        ''' <summary>
        ''' Provisional pattern size in millimetres, 50 by 30 by default, used whenever no pattern
        ''' size is taken from a loaded file.
        ''' </summary>
        <Category("パターン 指定")> _
        <Browsable(False)> _
        <PropertyDisplayName("仮ラベルサイズ(mm)")> _
        Public Property LabelSize() As SizeF
            Get
                Return mlabel_size
            End Get
            Set(ByVal Value As SizeF)
                mlabel_size = Value
            End Set
        End Property
        <Category("パターン 指定")> _
        <Description("パターンの仮サイズ(mm)")> _
        <PropertySortOrder(22)> _
        <XmlIgnore()> <PropertyDisplayName("仮サイズ幅(mm)")> _
        Public Property LabelWidth() As Single
            Get
                Return _
                    Math.Round(mlabel_size.Width, 1)
            End Get
            Set(ByVal Value As Single)
                mlabel_size.Width = Value
            End Set
        End Property
        <Category("パターン 指定")> _
        <Description("パターンの仮サイズ(mm)")> _
        <PropertySortOrder(23)> _
        <XmlIgnore()> <PropertyDisplayName("仮サイズ長さ(mm)")> _
        Public Property LabelHeight() As Single
            Get
                Return _
                    Math.Round(mlabel_size.Height, 1)
            End Get
            Set(ByVal Value As Single)
                mlabel_size.Height = Value
            End Set
        End Property
        ''' <summary>
        ''' Face shown when HanPrint is called with face -1, clamped to 0 there if the pattern has
        ''' fewer faces.
        ''' </summary>
        Private mlabel_preview_face As Integer
        <Category("パターン 指定")> _
        <Description("画面にプレビュー表示する面を指定します")> _
        <TypeConverter(GetType(clsLabel.clsFaceSelectConverter))> _
        <PropertyDisplayName("プレビュー表示面選択")> _
        Public Property LabelPreviewFace() As Integer
            Get
                Return mlabel_preview_face
            End Get
            Set(ByVal Value As Integer)
                mlabel_preview_face = Value
            End Set
        End Property
        ''' <summary>
        ''' Three-entry array indexed by arySide Front, Rear and Title; the three wrappers expose
        ''' the entries to the property grid, and only the array is saved.
        ''' </summary>
        Private mlabel_print_face As Integer()
        <Category("パターン 指定")> _
        <Description("タイトル印刷する面を指定します")> _
        <TypeConverter(GetType(clsLabel.clsFaceSelectConverterAllowNoSelect))> _
        <PropertyDisplayName("タイトル印刷面")> _
        Public Property LabelTitleFace() As Integer
            Get
                Return mlabel_print_face(arySide.Title)
            End Get
            Set(ByVal Value As Integer)
                mlabel_print_face(arySide.Title) = Value
            End Set
        End Property

        <Category("パターン 指定")> _
        <Description("版の表に印刷する面を指定します")> _
        <TypeConverter(GetType(clsLabel.clsFaceSelectConverter))> _
        <PropertyDisplayName("表印刷面選択")> _
        <XmlIgnore()> Public Property LabelPrintFace1() As Integer
            Get
                Return mlabel_print_face(arySide.Front)
            End Get
            Set(ByVal Value As Integer)
                mlabel_print_face(arySide.Front) = Value
            End Set
        End Property
        <Category("パターン 指定")> _
        <Description("版の裏に印刷する面を指定します")> _
        <TypeConverter(GetType(clsLabel.clsFaceSelectConverterAllowNoSelect))> _
        <PropertyDisplayName("裏印刷面選択")> _
        <XmlIgnore()> Public Property LabelPrintFace2() As Integer
            Get
                Return mlabel_print_face(arySide.Rear)
            End Get
            Set(ByVal Value As Integer)
                mlabel_print_face(arySide.Rear) = Value
            End Set
        End Property
        <Browsable(False)> _
        Public Property LabelPrintFace() As Integer()
            Get
                Return mlabel_print_face
            End Get
            Set(ByVal Value As Integer())
                mlabel_print_face = Value
            End Set
        End Property
        ''' <summary>
        ''' Entry 0 is used for every face except face 1, which uses entry 1.
        ''' </summary>
        Private mlabel_direction As enHanLabelDirection()
        <Category("パターン 指定")> _
        <Description("表面のパターン展開方向（正立,倒立）")> _
        <PropertyDisplayName("表展開方向")> _
        Public Property LabelDirectionFace0() As enHanLabelDirection
            Get
                Return mlabel_direction(0)
            End Get
            Set(ByVal Value As enHanLabelDirection)
                mlabel_direction(0) = Value
            End Set
        End Property
        <PropertyDisplayName("裏展開方向")> _
                <Category("パターン 指定")> _
                <Description("裏面のパターン展開方向（正立,倒立）")> _
        Public Property LabelDirectionFace1() As enHanLabelDirection
            Get
                Return mlabel_direction(1)
            End Get
            Set(ByVal Value As enHanLabelDirection)
                mlabel_direction(1) = Value
            End Set
        End Property
        ''' <summary>
        ''' Entries follow the same front and rear split as the directions; only Mirror1 flips the
        ''' slot image horizontally.
        ''' </summary>
        Private mlabel_mirror As enHanLabelMirror()
        <Category("パターン 指定")> _
        <PropertyDisplayName("表ミラー展開")> _
        <Description("表面のパターンミラー展開")> _
        Public Property LabelMirrorFace0() As enHanLabelMirror
            Get
                Return mlabel_mirror(0)
            End Get
            Set(ByVal Value As enHanLabelMirror)
                mlabel_mirror(0) = Value
            End Set
        End Property
        <Category("パターン 指定")> _
        <Description("裏面のパターンミラー展開")> _
        <PropertyDisplayName("裏ミラー展開")> _
        Public Property LabelMirrorFace1() As enHanLabelMirror
            Get
                Return mlabel_mirror(1)
            End Get
            Set(ByVal Value As enHanLabelMirror)
                mlabel_mirror(1) = Value
            End Set
        End Property
        ''' <summary>
        ''' HanPrint treats every value other than Dir0 as a 180-degree rotation.
        ''' </summary>
        <TypeConverter(GetType(EnumDisplayNameConverter))> _
        Public Enum enHanLabelDirection
            '正立
            <EnumDisplayName("正立")> Dir0 = 0
            '倒立
            <EnumDisplayName("倒立")> Dir2 = 2
        End Enum
        <TypeConverter(GetType(EnumDisplayNameConverter))> _
        Public Enum enHanLabelMirror
            '通常
            <EnumDisplayName("なし")> Mirror0 = 0
            '鏡像
            <EnumDisplayName("鏡像")> Mirror1 = 1
        End Enum
        Private mlabel_outline As Boolean
        <Category("パターン 指定")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <PropertyDisplayName("外枠印刷")> _
        <b("する", "しない")> _
       <Description("版出力時にパターンの外形を印刷")> _
        Public Property LabelOutlineVisible() As Boolean
            Get
                Return mlabel_outline
            End Get
            Set(ByVal Value As Boolean)
                mlabel_outline = Value
            End Set
        End Property
        Private mlabel_bgimage As Boolean
        <Category("パターン 指定")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <PropertyDisplayName("背景画像印刷")> _
        <Description("版出力時に背景画像とマスクを印刷")> _
        <b("する", "しない")> _
        Public Property LabelBgImageVisible() As Boolean
            Get
                Return mlabel_bgimage
            End Get
            Set(ByVal Value As Boolean)
                mlabel_bgimage = Value
            End Set
        End Property
        ''' <summary>
        ''' When True, HanPrint writes the map's finished count above each slot, subject to the
        ''' HanStyle rules in its drawing loop.
        ''' </summary>
        Private mlabel_count As Boolean
        <Category("版 ヘッダ－")> _
                <b("する", "しない")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <Description("版出力時にパターンごとに仕上枚数を表示")> _
        <PropertyDisplayName("仕上枚数表示")> _
        Public Property LabelCountVisible() As Boolean
            Get
                Return mlabel_count
            End Get
            Set(ByVal Value As Boolean)
                mlabel_count = Value
            End Set
        End Property
        ''' <summary>
        ''' オフセット
        ''' </summary>
        ''' <remarks></remarks>
        Private mlabel_count_offset As PointF
        ''' <summary>
        ''' Saved as one PointF in millimetres; the X and Y wrappers below are not saved themselves.
        ''' </summary>
        <Browsable(False)> _
        Public Property LabelCountOffset() As PointF
            Get
                Return mlabel_count_offset
            End Get
            Set(ByVal Value As PointF)
                mlabel_count_offset = Value
            End Set
        End Property
        <Category("版 ヘッダ－")> _
        <Description("仕上枚数表示の横オフセット")> _
        <PropertyDisplayName("  横オフセット(mm)")> _
        <XmlIgnore()> _
        Public Property LabelCountOffsetX() As Single
            Get
                Return mlabel_count_offset.X
            End Get
            Set(ByVal Value As Single)
                mlabel_count_offset.X = Value
            End Set
        End Property
        <Category("版 ヘッダ－")> _
        <Description("仕上枚数表示の縦オフセット")> _
        <PropertyDisplayName("  縦オフセット(mm)")> _
                <XmlIgnore()> _
        Public Property LabelCountOffsetY() As Single
            Get
                Return mlabel_count_offset.Y
            End Get
            Set(ByVal Value As Single)
                mlabel_count_offset.Y = Value
            End Set
        End Property
        ''' <summary>
        ''' Four flags, one per layout layer, read by HanPrint when choosing which layers to draw.
        ''' </summary>
        Private mlabel_layer_flag As Boolean()
        <Category("パターン 指定")> _
        <b("する", "しない")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <Description("レイアウトレイヤー1を版に出力")> _
        <PropertyDisplayName("レイアウト1印刷")> _
        Public Property LabelLayer1Visible() As Boolean
            Get
                Return mlabel_layer_flag(0)
            End Get
            Set(ByVal Value As Boolean)
                mlabel_layer_flag(0) = Value
            End Set
        End Property
        <Category("パターン 指定")> _
        <Description("レイアウトレイヤー2を版に出力")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <PropertyDisplayName("レイアウト2印刷")> _
        <b("する", "しない")> _
        Public Property LabelLayer2Visible() As Boolean
            Get
                Return mlabel_layer_flag(1)
            End Get
            Set(ByVal Value As Boolean)
                mlabel_layer_flag(1) = Value
            End Set
        End Property
        <Category("パターン 指定")> _
        <b("する", "しない")> _
        <Description("レイアウトレイヤー3を版に出力")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <PropertyDisplayName("レイアウト3印刷")> _
        Public Property LabelLayer3Visible() As Boolean
            Get
                Return mlabel_layer_flag(2)
            End Get
            Set(ByVal Value As Boolean)
                mlabel_layer_flag(2) = Value
            End Set
        End Property
        <Category("パターン 指定")> _
        <b("する", "しない")> _
        <Description("レイアウトレイヤー4を版に出力")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <PropertyDisplayName("レイアウト4印刷")> _
        Public Property LabelLayer4Visible() As Boolean
            Get
                Return mlabel_layer_flag(3)
            End Get
            Set(ByVal Value As Boolean)
                mlabel_layer_flag(3) = Value
            End Set
        End Property
#End Region
#Region "props 版 新レイアウト"
        '差込データ部
        Private mimport_name_actual As String
        ''' <summary>
        ''' Actual path of the data file, inserted for %IMPORT% in the header.
        ''' </summary>
        <Category("差込 データ")> _
        <PropertyDisplayName("実際の差込ファイルフルパス")> _
        <Browsable(False)> _
        Public Property ImportFileActual() As String
            Get
                Return mimport_name_actual
            End Get
            Set(ByVal Value As String)
                mimport_name_actual = Value
            End Set
        End Property
        Private mimport_name As String
        <Category("差込 データ")> _
        <Description("データファイル名")> _
        <PropertyFileExtention(clsFileName.enFileType.Import)> _
        <PropertyDisplayName("ファイル名")> _
        <Editor(GetType(clsFileNameEditorExt), GetType(Drawing.Design.UITypeEditor))> _
        Public Property ImportFile() As String
            Get
                Return mimport_name
            End Get
            Set(ByVal Value As String)
                mimport_name = Value
            End Set
        End Property
        Private mimport_table As String
        <Category("差込 データ")> _
        <Description("データテーブル名、シート名")> _
        <TypeConverter(GetType(cls_select_list_converter))> _
        <PropertyDisplayName("テーブル名")> _
        Public Property ImportTableName() As String
            Get
                Return mimport_table
            End Get
            Set(ByVal Value As String)
                mimport_table = Value
            End Set
        End Property
        Private mimport_header As Boolean
        <Category("差込 データ")> _
            <b("あり", "なし")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <Description("エクセルまたはテキストファイルの1行目をヘッダーとして扱う")> _
        <PropertyDisplayName("ヘッダー")> _
        Public Property ImportFileHeader() As Boolean
            Get
                Return mimport_header
            End Get
            Set(ByVal Value As Boolean)
                mimport_header = Value
            End Set
        End Property
        Private mimport_encode As String
        ''' <summary>
        ''' Not saved itself; the code page below is saved and restores this name on load. An empty
        ''' name is ignored, and lookup errors are swallowed.
        ''' </summary>
        <Category("差込 データ")> _
        <Description("データファイルの文字コード")> _
        <TypeConverter(GetType(clsEncodeNameConverter))> _
        <PropertyDisplayName("エンコード")> _
        <XmlIgnore()> _
        Public Property ImportFileEncode() As String
            Get
                Return mimport_encode
            End Get
            Set(ByVal Value As String)
                If Value.Length > 0 Then
                    Try
                        mimport_encode = Value
                        mimport_codepage = clsEncode.GetEncodingInfo(Value).CodePage
                    Catch e As Exception
                    End Try
                End If
            End Set
        End Property
        Private mimport_codepage As Integer
        ''' <summary>
        ''' Setting the code page also refreshes the encoding name, which is why the constructor
        ''' assigns it through this property rather than the field.
        ''' </summary>
        <Browsable(False)> _
        <Category("差込 データ")> _
        Public Property ImportFileCodePage() As Integer
            Get
                Return mimport_codepage
            End Get
            Set(ByVal Value As Integer)
                mimport_codepage = Value
                mimport_encode = clsEncode.GetEncodingInfo(Value).DisplayName
            End Set
        End Property
        Private mimport_delimiter As clsCsvFile.enDelimitor
        <Category("差込 データ")> _
        <Description("項目の区切り文字")> _
        <PropertyDisplayName("区切り文字")> _
        Public Property ImportFileDelimitor() As clsCsvFile.enDelimitor
            Get
                Return mimport_delimiter
            End Get
            Set(ByVal Value As clsCsvFile.enDelimitor)
                mimport_delimiter = Value
            End Set
        End Property
        Private mimport_quotes As Boolean
        <Category("差込 データ")> _
        <Description("項目を囲む """" があるかどうか")> _
        <b("あり", "なし")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <PropertyDisplayName(""""" 囲み")> _
        Public Property ImportFileQuotes() As Boolean
            Get
                Return mimport_quotes
            End Get
            Set(ByVal Value As Boolean)
                mimport_quotes = Value
            End Set
        End Property
        Private mimport_trimspace As Boolean
        <Category("差込 データ")> _
        <Description("項目の前後の空白を取り除くかどうか")> _
        <b("する", "しない")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <PropertyDisplayName("空白除去")> _
        Public Property ImportFileTrimSpace() As Boolean
            Get
                Return mimport_trimspace
            End Get
            Set(ByVal Value As Boolean)
                mimport_trimspace = Value
            End Set
        End Property
        ''' <summary>
        ''' パターンを選択するフィールド(名）
        ''' </summary>
        ''' <remarks></remarks>
        Private mimport_field_label As String
        ''' <summary>
        ''' パターンの表面/裏面インデックスを指定するフィールド(名）
        ''' </summary>
        ''' <remarks></remarks>
        Private mimport_field_face_index As String()
        ''' <summary>
        ''' パターンの表面/裏面名称を指定するフィールド(名）
        ''' </summary>
        ''' <remarks></remarks>
        Private mimport_field_face_name As String()
        ''' <summary>
        ''' Field names offered in the property grid come from SelectFields through
        ''' cls_select_list_converter, which chooses by the property's name.
        ''' </summary>
        <Category("差込 項目")> _
        <Description("パターン名を指定するフィールド名")> _
        <PropertyDisplayName("パターン選択指定")> _
        <TypeConverter(GetType(cls_select_list_converter))> _
        Public Property ImportFieldLabelName() As String
            Get
                Return mimport_field_label
            End Get
            Set(ByVal Value As String)
                mimport_field_label = Value
            End Set
        End Property
        <Category("差込 項目")> _
        <Description("パターン表面インデックス(0～)を指定するフィールド")> _
        <PropertyDisplayName("表面のインデックス")> _
        <TypeConverter(GetType(cls_select_list_converter))> _
        <XmlIgnore()> _
        Public Property ImportFieldFaceIndex1() As String
            Get
                Return mimport_field_face_index(0)
            End Get
            Set(ByVal Value As String)
                mimport_field_face_index(0) = Value
            End Set
        End Property
        <Category("差込 項目")> _
        <Description("パターン裏面インデックス(0～)を指定するフィールド")> _
        <PropertyDisplayName("裏面のインデックス")> _
        <TypeConverter(GetType(cls_select_list_converter))> _
        <XmlIgnore()> _
         Public Property ImportFieldFaceIndex2() As String
            Get
                Return mimport_field_face_index(1)
            End Get
            Set(ByVal Value As String)
                mimport_field_face_index(1) = Value
            End Set
        End Property
        <Category("差込 項目")> _
        <Description("パターンの表面名称を指定するフィールド名")> _
        <PropertyDisplayName("表面の名称指定")> _
        <TypeConverter(GetType(cls_select_list_converter))> _
        <XmlIgnore()> _
         Public Property ImportFieldFaceName1() As String
            Get
                Return mimport_field_face_name(0)
            End Get
            Set(ByVal Value As String)
                mimport_field_face_name(0) = Value
            End Set
        End Property
        <Category("差込 項目")> _
        <Description("パターンの裏面名称を指定するフィールド名")> _
        <PropertyDisplayName("裏面の名称指定")> _
        <TypeConverter(GetType(cls_select_list_converter))> _
        <XmlIgnore()> _
         Public Property ImportFieldFaceName2() As String
            Get
                Return mimport_field_face_name(1)
            End Get
            Set(ByVal Value As String)
                mimport_field_face_name(1) = Value
            End Set
        End Property
        ''' <summary>
        ''' Saved two-entry arrays for the front and rear face-index and face-name fields; the
        ''' per-face wrappers above are not saved.
        ''' </summary>
        <Browsable(False)> _
        Public Property ImportFieldFaceIndexArray() As String()
            Get
                Return mimport_field_face_index
            End Get
            Set(ByVal Value As String())
                mimport_field_face_index = Value
            End Set
        End Property
        <Browsable(False)> _
        Public Property ImportFieldFaceNameArray() As String()
            Get
                Return mimport_field_face_name
            End Get
            Set(ByVal Value As String())
                mimport_field_face_name = Value
            End Set
        End Property
        <Browsable(False)> _
        <XmlIgnore()> _
        Public Property ImportFieldFaceIndex() As String
            Get
                Return ""
            End Get
            Set(ByVal Value As String)
            End Set
        End Property
        <Browsable(False)> _
        <XmlIgnore()> _
        Public Property ImportFieldFaceName() As String
            Get
                Return ""
            End Get
            Set(ByVal Value As String)
            End Set
        End Property
        Private mimport_field_count As String
        <Category("差込 項目")> _
        <Description("印刷枚数を指定するフィールド名")> _
        <PropertyDisplayName("枚数指定")> _
        <TypeConverter(GetType(cls_select_list_converter))> _
        Public Property ImportFieldPrintCount() As String
            Get
                Return mimport_field_count
            End Get
            Set(ByVal Value As String)
                mimport_field_count = Value
            End Set
        End Property
        Private mimport_field_label_save_name As String
        <Category("差込 項目")> _
        <Description("保存するパターン名を指定するフィールド名")> _
        <PropertyDisplayName("パターン保存指定")> _
        <TypeConverter(GetType(cls_select_list_converter))> _
        Public Property ImportFieldLabelSaveName() As String
            Get
                Return mimport_field_label_save_name
            End Get
            Set(ByVal Value As String)
                mimport_field_label_save_name = Value
            End Set
        End Property
        ''' <summary>
        ''' When True, OutputImage widens characters that are not allowed in file names after merge
        ''' fields have been substituted into the image file name.
        ''' </summary>
        Private _ImportSaveNameToWide As Boolean
        <Category("差込 項目")> _
        <Description("保存ファイル名の禁止文字 \ / ? : * "" > < | を全角に変換します")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <b("する", "しない")> _
        <PropertyDisplayName("禁止文字の全角変換")> _
        Public Property ImportSaveNameToWide() As Boolean
            Get
                Return _ImportSaveNameToWide
            End Get
            Set(ByVal Value As Boolean)
                _ImportSaveNameToWide = Value
            End Set
        End Property
        ''' <summary>
        ''' 版展開の形式
        ''' </summary>
        ''' <remarks></remarks>
        Private mhan_style As enHanStyle
        ''' <summary>
        ''' In this file only Pattern10 and Pattern20 change HanPrint's behaviour: Pattern10 imports
        ''' only the first slot of a page, and Pattern20 limits where finished counts are shown.
        ''' </summary>
        <Category("版 展開")> _
        <Description("版にパターンを展開する方法")> _
        <PropertyDisplayName("割付方法指定")> _
        Public Property HanStyle() As enHanStyle
            Get
                Return mhan_style
            End Get
            Set(ByVal Value As enHanStyle)
                mhan_style = Value
            End Set
        End Property
        Private mhan_purge_count0 As Boolean
        <Category("版 展開")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <b("除外", "残す")> _
        <Description("枚数欄が 0 (空白)のレコードを除外する")> _
        <PropertyDisplayName("0枚のレコード")> _
        Public Property HanPurgeCount0() As Boolean
            Get
                Return mhan_purge_count0
            End Get
            Set(ByVal Value As Boolean)
                mhan_purge_count0 = Value
            End Set
        End Property
        ''' <summary>
        ''' 版に印刷するパターンの固定枚数(0-手動)
        ''' </summary>
        ''' <remarks></remarks>
        Private mhan_fix_count As Integer
        ''' <summary>
        ''' Negative values are ignored and keep the previous value; HanPrint reads it to decide
        ''' which slots show the finished count in Pattern20.
        ''' </summary>
        <Category("版 展開")> _
        <Description("0以上のとき、この値を各レコードの印刷枚数に代えて使用します")> _
        <PropertyDisplayName("固定枚数")> _
        Public Property HanFixCount() As Integer
            Get
                Return mhan_fix_count
            End Get
            Set(ByVal Value As Integer)
                If Value >= 0 Then
                    mhan_fix_count = Value
                End If
            End Set
        End Property
        ''' <summary>
        ''' 不足パターン数
        ''' </summary>
        ''' <remarks></remarks>
        Private mhan_add_count As Integer
        ''' <summary>
        ''' Negative values are ignored and keep the previous value.
        ''' </summary>
        <Category("版 展開")> _
        <Description("パターンを余分に印刷する枚数")> _
        <PropertyDisplayName("予備枚数")> _
        Public Property HanAddCount() As Integer
            Get
                Return mhan_add_count
            End Get
            Set(ByVal Value As Integer)
                If Value >= 0 Then
                    mhan_add_count = Value
                End If
            End Set
        End Property
        ''' <summary>
        ''' 自動割付時の印刷枚数閾値
        ''' </summary>
        ''' <remarks></remarks>
        Private mhan_auto_threshold As Integer
        ''' <summary>
        ''' Negative values are ignored and keep the previous value.
        ''' </summary>
        <Category("版 展開")> _
        <Description("版の自動割付枚数の閾値、値が大きいと版数が少なく、小さいと無駄枚数が多くなる")> _
        <PropertyDisplayName("枚数閾値")> _
         Public Property HanAutoThreshold() As Integer
            Get
                Return mhan_auto_threshold
            End Get
            Set(ByVal Value As Integer)
                If Value >= 0 Then mhan_auto_threshold = Value
            End Set
        End Property

#End Region
#Region "props　グループトンボ"
        ''' <summary>
        ''' Selects the branch taken in layout_trim_mark and the corner shape drawn by draw_corner.
        ''' </summary>
        Private mtrm_type As enHanTrimMark
        '種類
        <Category("版 トンボ")> _
        <Description("トンボの形式を選択します")> _
        <PropertyDisplayName("種別")> _
        Public Property TrimMarkType() As enHanTrimMark
            Get
                Return mtrm_type
            End Get
            Set(ByVal Value As enHanTrimMark)
                mtrm_type = Value
            End Set
        End Property
        Private mtrm_option1 As Boolean
        <Category("版 トンボ")> _
        <b("あり", "なし")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <Description("┤├ ┴ ┬ 型トンボの有無を指定します")> _
        <PropertyDisplayName("パターン中央")> _
        Public Property TrimMarkOption1() As Boolean
            Get
                Return mtrm_option1
            End Get
            Set(ByVal Value As Boolean)
                mtrm_option1 = Value
            End Set
        End Property
        ''' <summary>
        ''' Length in millimetres shared by corner lines, side marks, inner lines, crossbars and
        ''' centre marks; 5 by default.
        ''' </summary>
        Private mtrm_length As Single
        <Category("版 トンボ")> _
         <Description("トンボ線の長さ指定します")> _
        <PropertyDisplayName("線長(mm)")> _
        Public Property TrimLineLength() As Single
            Get
                Return mtrm_length
            End Get
            Set(ByVal Value As Single)
                mtrm_length = Value
            End Set
        End Property
        ''' <summary>
        ''' Gap in millimetres between a slot edge and where its marks start; 2 by default, and also
        ''' the enlargement for the Type6 rectangle.
        ''' </summary>
        Private mtrm_distance As Single
        <Category("版 トンボ")> _
        <Description("本体とトンボ線の距離を指定します")> _
        <PropertyDisplayName("距離(mm)")> _
        Public Property TrimDistance() As Single
            Get
                Return mtrm_distance
            End Get
            Set(ByVal Value As Single)
                mtrm_distance = Value
            End Set
        End Property
        Private mtrm_tcross As Single
        <Category("版 トンボ")> _
        <Description("Ｔ型の重ね量を指定します(0のときT、≠0のとき＋")> _
        <PropertyDisplayName("重ね(mm)")> _
        Public Property TrimCrossLength() As Single
            Get
                Return mtrm_tcross
            End Get
            Set(ByVal Value As Single)
                mtrm_tcross = Value
            End Set
        End Property
        ''' <summary>
        ''' Page centre mark style; No skips the centre marks entirely in layout_trim_mark.
        ''' </summary>
        Private mtrm_center As enHanCenterTrim
        <Category("版 トンボ")> _
        <Description("用紙中央マークを指定します")> _
        <PropertyDisplayName("中央マーク")> _
        Public Property TrimCenter() As enHanCenterTrim
            Get
                Return mtrm_center
            End Get
            Set(ByVal Value As enHanCenterTrim)
                mtrm_center = Value
            End Set
        End Property
        ''' <summary>
        ''' センタートンボ出力位置
        ''' </summary>
        ''' <remarks></remarks>
        Private mtrm_center_offset As Single
        <Category("版 トンボ")> _
        <Description("用紙中央マークの位置を用紙端からの距離で指定")> _
        <PropertyDisplayName("中央マーク位置(mm)")> _
        Public Property TrimCenterOffset() As Single
            Get
                Return mtrm_center_offset
            End Get
            Set(ByVal Value As Single)
                mtrm_center_offset = Value
            End Set
        End Property
        ''' <summary>
        ''' Border frames are drawn only when this is greater than zero, whatever trim mark type is
        ''' chosen.
        ''' </summary>
        Private mtrm_border_width As Single
        <Category("版 トンボ")> _
        <Description("パターン枠線の太さ、0 のとき枠線なし")> _
        <PropertyDisplayName("枠線の太さ(mm)")> _
        Public Property TrimBorderWidth() As Single
            Get
                Return mtrm_border_width
            End Get
            Set(ByVal Value As Single)
                mtrm_border_width = Value
            End Set
        End Property
        Private mtrm_border_offset As Single
        <Category("版 トンボ")> _
        <Description("パターン端から枠線の距離を指定")> _
        <PropertyDisplayName("枠線の位置(mm)")> _
        Public Property TrimBorderOffset() As Single
            Get
                Return mtrm_border_offset
            End Get
            Set(ByVal Value As Single)
                mtrm_border_offset = Value
            End Set
        End Property
        ''' <summary>
        ''' Values are 0, 10, 20 and 30, but label_position matches members by name, so only the
        ''' members matter to layout.
        ''' </summary>
        <TypeConverter(GetType(EnumDisplayNameConverter))> _
        Public Enum enHanMapDirection
            '左上右 縦
            <EnumDisplayName("左上→")> Dir0 = 0
            '右上左 縦
            <EnumDisplayName("←右上")> Dir1 = 10
            '左上下 横
            <EnumDisplayName("左上↓")> Dir2 = 20
            '右上下 横
            <EnumDisplayName("↓右上")> Dir3 = 30
        End Enum
        <TypeConverter(GetType(EnumDisplayNameConverter))> _
        Public Enum enHanStyle
            '--- 旧仕様
            '先頭を１ 版 に展開
            <EnumDisplayName("サンプル用")> Pattern0 = 0
            '--- 新仕様 ver.6.5
            '一枚にif=0 の複数枚を割り当て
            <EnumDisplayName("レコード/1版")> Pattern10 = 10
            'レコードの印刷枚数を順に割り当て
            <EnumDisplayName("レコード詰込")> Pattern20 = 20
            '枚数を整数 N に丸め その枚数をパターン1枚の枚数とする
            <EnumDisplayName("自動割付1 ロス減")> Pattern30 = 30
            '枚数を整数 M ≦ N に丸めその M に対してM台取り 残りをかき集めて1表で出力する 版の総数を少なくする
            <EnumDisplayName("自動割付2 版数減")> Pattern40 = 40
        End Enum
        ''' <summary>
        ''' Type1, Type4 and Type5 take the default branches in both layout_trim_mark and
        ''' draw_corner, giving the outer-edge layout with single L corners.
        ''' </summary>
        <TypeConverter(GetType(EnumDisplayNameConverter))> _
        Public Enum enHanTrimMark
            <EnumDisplayName("なし")> No = 0
            <EnumDisplayName("種類1")> Type1 = 10
            <EnumDisplayName("種類2")> Type21 = 21
            <EnumDisplayName("種類3")> Type22 = 22
            <EnumDisplayName("種類4")> Type31 = 31
            <EnumDisplayName("種類5")> Type32 = 32
            <EnumDisplayName("種類6")> Type4 = 40
            <EnumDisplayName("種類7")> Type5 = 50
            <EnumDisplayName("種類8")> Type6 = 60
        End Enum
        <TypeConverter(GetType(EnumDisplayNameConverter))> _
        Public Enum enHanCenterTrim
            '無し
            <EnumDisplayName("なし")> No = 0
            '＋
            <EnumDisplayName("＋")> Plus = 10
            '＋○
            <EnumDisplayName("○と＋")> PlusC = 11
            '直線
            <EnumDisplayName("直線")> Line = 20
        End Enum
#End Region
#Region "props　ヘッダー"
        ''' <summary>
        ''' Only No is tested; any other value draws the header.
        ''' </summary>
        <TypeConverter(GetType(EnumDisplayNameConverter))> _
        Public Enum enHeaderStyle
            <EnumDisplayName("なし")> No = 0
            <EnumDisplayName("標準")> Style1 = 10
        End Enum
        Private mheader_style As enHeaderStyle
        <Category("版 ヘッダ－")> _
        <Description("ヘッダー印字の指定")> _
        <PropertyDisplayName("表示方法")> _
        Public Property HeaderStyle() As enHeaderStyle
            Get
                Return mheader_style
            End Get
            Set(ByVal Value As enHeaderStyle)
                mheader_style = Value
            End Set
        End Property
        ''' <summary>
        ''' Not saved directly; HeaderFontAsString carries the font through clsFont conversion.
        ''' </summary>
        Private mheader_font As Font
        <Category("版 ヘッダ－")> _
        <Description("ヘッダー印字のフォント")> _
        <XmlIgnore()> _
        <PropertyDisplayName("フォント")> _
        Public Property HeaderFont() As Font
            Get
                Return mheader_font
            End Get
            Set(ByVal Value As Font)
                mheader_font = Value
            End Set
        End Property
        ''' <summary>
        ''' Not saved directly; HeaderColorName carries it by name.
        ''' </summary>
        Private mheader_color As Color
        <Category("版 ヘッダ－")> _
        <XmlIgnore()> _
        <Description("ヘッダー印字の色")> _
        <PropertyDisplayName("色")> _
        Public Property HeaderColor() As Color
            Get
                Return mheader_color
            End Get
            Set(ByVal Value As Color)
                mheader_color = Value
            End Set
        End Property
        <Browsable(False)> _
        Public Property HeaderFontAsString() As String
            Get
                Return clsFont.ConvertToString(Of Font)(mheader_font)
            End Get
            Set(ByVal Value As String)
                mheader_font = clsFont.ConvertFromString(Of Font)(Value)
            End Set
        End Property
        <Browsable(False)> _
        Public Property HeaderColorName() As String
            Get
                Return mheader_color.Name
            End Get
            Set(ByVal Value As String)
                mheader_color = modMisc.ColorFromNameEx(Value)
            End Set
        End Property
        ''' <summary>
        ''' ヘッダー印字のマージン(mm)
        ''' </summary>
        ''' <remarks></remarks>
        Private mheader_margine As PointF
        <Category("版 ヘッダ－")> _
            <Description("ヘッダー印字の横方向のマージンを指定")> _
            <PropertyDisplayName("横マージン(mm)")> _
                Public Property HeaderMargineX() As Single
            Get
                Return mheader_margine.X
            End Get
            Set(ByVal Value As Single)
                mheader_margine.X = Value
            End Set
        End Property
        <Category("版 ヘッダ－")> _
                <Description("ヘッダー印字の縦方向のマージンを指定")> _
            <PropertyDisplayName("縦マージン(mm)")> _
                    Public Property HeaderMargineY() As Single
            Get
                Return mheader_margine.Y
            End Get
            Set(ByVal Value As Single)
                mheader_margine.Y = Value
            End Set
        End Property
        ''' <summary>
        ''' Four texts for the top-left, top-right, bottom-left and bottom-right header positions,
        ''' with % placeholders and merge fields substituted by layout_header.
        ''' </summary>
        Private mheader_ftext As String()
        <Category("版 ヘッダ－")> _
                <Description("ヘッダー内容（書式指定可能）")> _
                            <PropertyDisplayName("表示内容")> _
        Public Property HeaderFormatText() As String()
            Get
                Return mheader_ftext
            End Get
            Set(ByVal Value As String())
                mheader_ftext = Value
            End Set
        End Property
#End Region
#Region "　propsProperties 版 出力"
        ''' <summary>
        ''' Output DPI per axis; OutputImage sizes its bitmap from it, and every change recomputes
        ''' the pixels-per-millimetre scale.
        ''' </summary>
        Private mdpi As SizeF
        <Category("版 出力")> _
        <XmlIgnore()> <PropertyDisplayName("解像度(DPI)")> _
        <Description("版出力時の解像度(DPI)")> _
        Public ReadOnly Property DpiXY() As Single
            Get
                Return mdpi.Width
            End Get
        End Property
        <Category("版 出力")> _
        <Browsable(False)> _
        <Description("版出力時のX,Y解像度(DPI)")> _
        <PropertyDisplayName("解像度(DPI)")> _
        Public Property Dpi() As SizeF
            Get
                Return mdpi
            End Get
            Set(ByVal Value As SizeF)
                mdpi = Value
                update_scale()
            End Set
        End Property
        ''' <summary>
        ''' ラベルのサイズと方向
        ''' </summary>
        ''' <remarks></remarks>
        Private msize_info As clsPaperInfo
        ''' <summary>
        ''' Paper size and direction; page size in millimetres for layout and pixels is read from
        ''' here, and the wrappers below edit this same object.
        ''' </summary>
        <Category("版 出力")> _
             <Browsable(False)> _
             <Description("版出力時サイズ情報")> _
        Public Property SizeInfo() As clsPaperInfo
            Get
                Return msize_info
            End Get
            Set(ByVal Value As clsPaperInfo)
                msize_info = Value
                update_scale()
            End Set
        End Property
        <Category("版 出力")> _
        <XmlIgnore()> _
        <PropertyDisplayName("サイズ選択")> _
        <Description("版出力時サイズ情報")> _
        Public Property SizeCode() As clsPaper.enSize
            Get
                Return msize_info.Code
            End Get
            Set(ByVal Value As clsPaper.enSize)
                msize_info.Code = Value
                update_scale()
            End Set
        End Property
        <Category("版 出力")> _
        <PropertySortOrder(1)> _
        <XmlIgnore()> _
        <Browsable(True)> _
        <PropertyDisplayName("カスタム幅(mm)")> _
        <Description("版サイズカスタム幅(mm)")> _
        Public Property Width() As Single
            Get
                Return msize_info.Width
            End Get
            Set(ByVal Value As Single)
                msize_info.Width = Value
                update_scale()
            End Set
        End Property
        <Category("版 出力")> _
        <PropertySortOrder(2)> _
        <XmlIgnore()> _
        <Browsable(True)> _
        <PropertyDisplayName("カスタム高さ(mm)")> _
        <Description("版サイズカスタム高さ(mm)")> _
        Public Property Height() As Single
            Get
                Return msize_info.Height
            End Get
            Set(ByVal Value As Single)
                msize_info.Height = Value
                update_scale()
            End Set
        End Property
        <Category("版 出力")> _
        <XmlIgnore()> _
        <PropertyDisplayName("用紙方向")> _
        <Description("版出力時サイズ情報")> _
        Public Property Direction() As clsPaper.enDirection
            Get
                Return msize_info.Direction
            End Get
            Set(ByVal Value As clsPaper.enDirection)
                msize_info.Direction = Value
                update_scale()
            End Set
        End Property
        ''' <summary>
        ''' 出力Bitmapの背景色
        ''' </summary>
        ''' <remarks></remarks>
        Private mback_color As Color
        ''' <summary>
        ''' Not saved directly; BackColorName carries it. HanPrint clears the whole page with this
        ''' colour before drawing.
        ''' </summary>
        <XmlIgnore()> _
        <PropertyDisplayName("背景色")> _
        <Description("版出力時の背景色")> _
        <Category("版 出力")> _
        Public Property BackColor() As Color
            Get
                Return mback_color
            End Get
            Set(ByVal Value As Color)
                mback_color = Value
            End Set
        End Property

        <Browsable(False)> _
        <Category("内部で使用")> _
        Public Property BackColorName() As String
            Get
                Return mback_color.Name
            End Get
            Set(ByVal Value As String)
                mback_color = modMisc.ColorFromNameEx(Value)
            End Set
        End Property
        ''' <summary>
        ''' Not saved. 1-based start page for image output, 0 for every page; negative values are
        ''' ignored.
        ''' </summary>
        Private mpage_start As Integer
        <XmlIgnore()> <Category("版 出力")> _
        <PropertyDisplayName("開始ページ")> _
        <Description("版出力開始ページ(1～)、0のとき全ページ")> _
        Public Property StartPageIndex() As Integer
            Get
                Return mpage_start
            End Get
            Set(ByVal Value As Integer)
                If Value >= 0 Then
                    mpage_start = Value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Not saved. 1-based end page; OutputImage clamps it to the page count and uses only the
        ''' start page when it is below the start.
        ''' </summary>
        Private mpage_end As Integer
        <XmlIgnore()> <Category("版 出力")> _
        <PropertyDisplayName("終了ページ")> _
        <Description("版出力終了ページ(1～)、0のとき最終ページまで")> _
        Public Property EndPageIndex() As Integer
            Get
                Return mpage_end
            End Get
            Set(ByVal Value As Integer)
                If Value >= 0 Then
                    mpage_end = Value
                End If
            End Set
        End Property
#End Region
#Region "props　版 出力Bitmap"
        ''' <summary>
        ''' 版出力時のピクセル形式
        ''' </summary>
        ''' <remarks></remarks>
        Private mformat As Imaging.PixelFormat
        ''' <summary>
        ''' Pixel format for the output, preview and slot bitmaps; 24-bit RGB by default.
        ''' </summary>
        <Browsable(False)> _
        <Description("版出力時のピクセル形式")> _
        <PropertyDisplayName("画像ピクセル形式")> _
        <Category("版 出力(画像)")> _
        Public Property PixelFormat() As Imaging.PixelFormat
            Get
                Return mformat
            End Get
            Set(ByVal Value As Imaging.PixelFormat)
                mformat = Value
            End Set
        End Property
        Private mimage_file_name As String
        <PropertyDisplayName("画像ファイル名")> _
        <Category("版 出力(画像)")> _
        <Description("出力ファイル名を指定します")> _
        Public Property ImageFileName() As String
            Get
                Return mimage_file_name
            End Get
            Set(ByVal Value As String)
                mimage_file_name = Value
            End Set
        End Property
        ''' <summary>
        ''' Digits of the page number appended to image file names; 0 disables numbering, which in
        ''' turn disables multi-page TIFF merging.
        ''' </summary>
        Private mimage_file_number_digit As Integer
        <PropertyDisplayName("ファイル連番桁数")> _
        <Category("版 出力(画像)")> _
        <Description("出力ファイル名に付加する連番の桁数を指定します（0のとき連番なし）")> _
        Public Property ImageFileNumberDigit As Integer
            Get
                Return mimage_file_number_digit
            End Get
            Set(ByVal Value As Integer)
                mimage_file_number_digit = Value
            End Set
        End Property
        Private mimage_file_preview As Boolean
        <PropertyDisplayName("画像プレビュー")> _
        <Category("版 出力(画像)")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <b("する", "しない")> _
        <Description("出力ファイルを自動プレビューします（表示アプリケーションの関連付けが必要です）")> _
        Public Property FilePreview As Boolean
            Get
                Return mimage_file_preview
            End Get
            Set(ByVal Value As Boolean)
                mimage_file_preview = Value
            End Set
        End Property
        ''' <summary>
        ''' Applies the two-level conversion to TIFF and BMP output and chooses 1 bit per pixel when
        ''' pages are merged.
        ''' </summary>
        Private mtiff_bw As Boolean
        <PropertyDisplayName("TIFF 画像形式")> _
        <Category("版 出力(画像)")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <b("2値画像", "カラー画像")> _
        <Description("画像ファイルを2値形式で出力します")> _
        Public Property TiffBW As Boolean
            Get
                Return mtiff_bw
            End Get
            Set(ByVal Value As Boolean)
                mtiff_bw = Value
            End Set
        End Property
        <TypeConverter(GetType(EnumDisplayNameConverter))> _
        Public Enum enTiffCompression
            '非圧縮
            <EnumDisplayName("非圧縮")> None = 6  'EncoderValue.CompressionNone
            'LZW
            <EnumDisplayName("LZW")> LZW = 2  'EncoderValue.CompressionLZW
            'RLE
            <EnumDisplayName("RLE")> RLE = 5  'EncoderValue.CompressionRle
            'CCITT3
            <EnumDisplayName("CCITT3")> CCITT3 = 3  'EncoderValue.CompressionCcitt3
            'CCITTF4
            <EnumDisplayName("CCITT4")> CCITT4 = 4  'EncoderValue.CompressionCcitt4
        End Enum
        ''' <summary>
        ''' Stored as the enum and cast to EncoderValue when saving two-level images.
        ''' </summary>
        Private mtiff_compression As enTiffCompression
        <Category("版 出力(画像)")> _
        <PropertyDisplayName("TIFF 2値圧縮形式")> _
        <Description("2値画像TIFFファイルの圧縮形式を指定します")> _
        Public Property TiffCompression As enTiffCompression
            Get
                Return mtiff_compression
            End Get
            Set(ByVal Value As enTiffCompression)
                mtiff_compression = Value
            End Set
        End Property
        ''' <summary>
        ''' Only values up to 1.0 are stored; larger values leave the previous threshold in place.
        ''' </summary>
        <Category("版 出力(画像)")> _
        <PropertyDisplayName("TIFF 2値化閾値")> _
        <Description("2値化の閾値を0～1.0で指定します")> _
        Public Property TiffBwThreshold As Single
            Get
                Return mtiff_bwthresh
            End Get
            Set(ByVal Value As Single)
                If Value <= 1.0 Then
                    mtiff_bwthresh = Value
                End If
            End Set
        End Property
        Private mtiff_bwthresh As Single
        <Category("版 出力(画像)")> _
        <PropertyDisplayName("TIFF マルチページ")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <b("する", "しない")> _
        <Description("TIFFファイルをマルチページ形式で出力します")> _
        Public Property TiffMultiPage As Boolean
            Get
                Return mtiff_multi
            End Get
            Set(ByVal Value As Boolean)
                mtiff_multi = Value
            End Set
        End Property
        ''' <summary>
        ''' Auto-implemented property; OutputImage writes the extra BMP only when the name contains
        ''' .TIF and multi-page output is off.
        ''' </summary>
        Private mtiff_multi As Boolean
        <PropertyDisplayName("TIFF＋BMP出力")> _
        <Description("TIFFとBMPファイルを両方出力します（TIFFマルチページ指定時は無効")> _
        <Category("版 出力(画像)")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <b("する", "しない")> _
        Public Property TiffAndBmp As Boolean
#End Region
#Region "props 版 出力Printer"
        Private mprinter_name As String
        <Category("版 出力(プリンター)")> _
        <PropertyDisplayName("プリンター名")> _
        <TypeConverter(GetType(clsPrinterNameConverter))> _
        <Description("出力プリンター名")> _
        Public Property PrinterName() As String
            Get
                Return mprinter_name
            End Get
            Set(ByVal Value As String)
                mprinter_name = Value
            End Set
        End Property
        ''' <summary>
        ''' XmlSerializer omits a value equal to the DefaultValue attribute when saving, and the
        ''' constructor starts at the same 1, so an omitted element loads back as 1.
        ''' </summary>
        Private _PrinterCopies As Integer
        <Category("版 出力(プリンター)")> _
        <PropertyDisplayName("部数")> _
        <DefaultValue(GetType(Integer), "1")> _
        <Description("プリンターに出力する部数の初期値")> _
        Public Property PrinterCopies() As Integer
            Get
                Return _PrinterCopies
            End Get
            Set(ByVal Value As Integer)
                _PrinterCopies = Value
            End Set
        End Property
        Private _PrinterUsePageCount As Boolean
        <Category("版 出力(プリンター)")> _
        <PropertyDisplayName("印刷枚数で出力")> _
        <b("有効", "無効")> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <Description("印刷枚数相当の部数を出力する")> _
        Public Property PrinterUsePageCount() As Boolean
            Get
                Return _PrinterUsePageCount
            End Get
            Set(ByVal Value As Boolean)
                _PrinterUsePageCount = Value
            End Set
        End Property
#End Region
#Region "props 版　情報"
        ''' <summary>
        ''' One list shared by ErrorListDisplay and ErrorList; HanPrint clears and refills it on
        ''' every page.
        ''' </summary>
        Private merror_list As List(Of String)
        Private merror_list_enable As Boolean
        <Category("版情報")> _
        <XmlIgnore()> _
        <TypeConverter(GetType(cls_error_list_converter))> _
        <PropertyDisplayName("エラー情報")> _
        <Description("版のエラー情報")> _
        <Editor(GetType(cls_error_list), GetType(System.Drawing.Design.UITypeEditor))> _
        <[ReadOnly](True)> _
        Public ReadOnly Property ErrorListDisplay() As List(Of String)
            Get
                Return merror_list
            End Get
        End Property
        <Category("版情報")> _
        <b("する", "しない")> _
        <XmlIgnore()> _
        <TypeConverter(GetType(clsBooleanTextConverter))> _
        <PropertyDisplayName("エラー表示")> _
         <Description("エラー表示の有無を選択")> _
         Public Property ErrorListEnable() As Boolean
            Get
                Return merror_list_enable
            End Get
            Set(ByVal Value As Boolean)
                merror_list_enable = Value
            End Set
        End Property
        <Category("内部で使用")> _
        <XmlIgnore()> _
        <Browsable(False)> _
        <Description("エラー情報")> _
        Public Property ErrorList() As List(Of String)
            Get
                Return merror_list
            End Get
            Set(ByVal Value As List(Of String))
                merror_list = Value
            End Set
        End Property
        ''' <summary>
        ''' Requires the list to exist; the constructor creates it, and assigning Nothing through
        ''' ErrorList would make this throw.
        ''' </summary>
        Public Sub ErrorListClear()
            merror_list.Clear()
        End Sub

#End Region
#Region "constructors"
        ''' <summary>
        ''' Runs the full default chain and then adds the default header font and texts.
        ''' </summary>
        Public Sub New(ByVal dpi As Single)
            Me.New(dpi, dpi)
            init_header()
        End Sub
        ''' <summary>
        ''' Applies the given DPI after all defaults, replacing the 300 DPI set at the end of the
        ''' parameterless constructor.
        ''' </summary>
        Public Sub New(ByVal dpix As Single, ByVal dpiy As Single)
            Me.New()
            Dpi = New SizeF(dpix, dpiy)
        End Sub
        ''' <summary>
        ''' Parameterless constructor, also used by XmlSerializer when loading; every array that the
        ''' single-value wrappers index is allocated here, so those wrappers work before any file is
        ''' read.
        ''' </summary>
        Public Sub New()
            mfile_name = ""
            mmap_direction = New enHanMapDirection() {enHanMapDirection.Dir0, enHanMapDirection.Dir0}
            mlabel_fullname = ""
            mlabel_size = New SizeF(50, 30)
            mlabel_print_face = New Integer() {0, 1, -1}
            mlabel_direction = New enHanLabelDirection() {enHanLabelDirection.Dir0, enHanLabelDirection.Dir0}
            mlabel_mirror = New enHanLabelMirror() {enHanLabelMirror.Mirror0, enHanLabelMirror.Mirror0}
            mlabel_layer_flag = New Boolean() {True, True, True, True}
            mimport_name_actual = ""
            mimport_name = ""
            mimport_table = ""
            mimport_header = True
            ImportFileCodePage = 932
            mimport_quotes = True
            mimport_field_label = ""
            mimport_field_face_index = New String() {"", ""}
            mimport_field_face_name = New String() {"", ""}
            mimport_field_count = ""
            mimport_field_label_save_name = ""
            mhan_style = enHanStyle.Pattern0
            mrowcol_auto = True
            mgap_auto = False
            mtrm_length = 5
            mtrm_distance = 2
            mheader_color = Color.Black
            mheader_margine = New PointF(5, 5)
            mheader_ftext = New String() {"", "", "", ""}
            msize_info = New clsPaperInfo()
            msize_info.Code = clsPaper.enSize.A4
            mback_color = Color.White
            mformat = Imaging.PixelFormat.Format24bppRgb
            mimage_file_name = ""
            mtiff_compression = enTiffCompression.CCITT4
            mtiff_bwthresh = 0.5
            mprinter_name = ""
            _PrinterCopies = 1
            merror_list = New List(Of String)
            Dpi = New SizeF(300, 300)
        End Sub
        ''' <summary>
        ''' Default header: font at 10 points and four texts built from the % placeholders replaced
        ''' in layout_header.
        ''' </summary>
        Private Sub init_header()
            mheader_font = _
                New Font(clsMessage.Text("ＭＳ Ｐゴシック"), 10, FontStyle.Regular)
            mheader_ftext(0) = _
               clsMessage.Text("版印刷 - %DATE% %TIME%\n版印刷枚数 %PRINTCOUNT% / 仕上がり枚数 %PRINT%")
            mheader_ftext(1) = _
                clsMessage.Text("ページ [%PAGE%/%PAGECOUNT% %FACE%]")
            mheader_ftext(2) = _
                clsMessage.Text("版 [%SHEET%]")
            mheader_ftext(3) = _
                             clsMessage.Text("差込 [%IMPORT%] テーブル [%TABLE%]\nパターン [%PATTERN%]")
        End Sub
#End Region
        '--- 内部利用
        Private mscale As PointF
        ''' <summary>
        ''' Pixels per millimetre for each axis, DPI divided by 25.4. Example: 300 DPI gives about
        ''' 11.81.
        ''' </summary>
        Public Function Scale() As PointF
            Return mscale
        End Function
        Private Sub update_scale()
            mscale.X = mdpi.Width / 25.4F
            mscale.Y = mdpi.Height / 25.4F
        End Sub
        Private mselect_table_names As String()
        <Category("内部で使用")> _
        <Browsable(False)> _
        <XmlIgnore()> _
        <Description("データテーブル名のリスト")> _
         Public Property SelectTables() As String()
            Get
                Return mselect_table_names
            End Get
            Set(ByVal Value As String())
                mselect_table_names = Value
            End Set
        End Property
        Private mselect_field_names As String()
        <Browsable(False)> _
        <Category("内部で使用")> _
        <XmlIgnore()> _
        <Description("データフィールド名のリスト")> _
         Public Property SelectFields() As String()
            Get
                Return mselect_field_names
            End Get
            Set(ByVal Value As String())
                mselect_field_names = Value
            End Set
        End Property
        '--- select converter 
        Private Class cls_select_list_converter
            Inherits StringConverter
            Public Overrides Function GetStandardValuesSupported(ByVal _
                context As System.ComponentModel.ITypeDescriptorContext) As Boolean
                Return True
            End Function
            Public Overrides Function GetStandardValues(ByVal _
            context As System.ComponentModel.ITypeDescriptorContext) As  _
            System.ComponentModel.TypeConverter.StandardValuesCollection
                Dim ins As clsHanSheetInfo = CType(context.Instance, clsHanSheetInfo)
                Dim selects As String() = New String(-1) {}
                If context.PropertyDescriptor.Name.Contains("ImportTable") Then
                    selects = ins.SelectTables
                ElseIf context.PropertyDescriptor.Name.Contains("ImportField") Then
                    selects = ins.SelectFields
                End If
                Return New TypeConverter.StandardValuesCollection(selects)
            End Function

            ''' <summary>
            ''' Not exclusive, so the grid still accepts names typed by hand that are not in the
            ''' list.
            ''' </summary>
            Public Overrides Function GetStandardValuesExclusive( _
            ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
                Return False
            End Function
        End Class

    End Class
    ''' <summary>
    ''' Shows the error list in the property grid as a count of errors or a "none" text, and "---"
    ''' when the value is not a string list.
    ''' </summary>
    Private Class cls_error_list_converter
        Inherits StringConverter
        Public Overrides Function ConvertTo( _
        ByVal context As System.ComponentModel.ITypeDescriptorContext, _
        ByVal culture As System.Globalization.CultureInfo, _
        ByVal value As Object, ByVal destinationType As System.Type) As Object

            If destinationType Is GetType(String) Then
                Dim msg As String = _
                "---"
                If TypeOf (value) Is List(Of String) Then
                    Dim lst As List(Of String) = _
                        CType(value, List(Of String))
                    If lst.Count > 0 Then
                        msg = _
                            String.Format(clsMessage.Text("{0}件のエラー"), lst.Count)
                    Else
                        msg = _
                            clsMessage.Text("なし")
                    End If
                End If
                Return msg
            End If
            Return MyBase.ConvertTo(context, culture, _
                                    value, destinationType)
        End Function
    End Class
    ''' <summary>
    ''' Modal editor for the error property: opens the error dialog only when the list has entries
    ''' and always returns the value unchanged.
    ''' </summary>
    Public Class cls_error_list
        Inherits Drawing.Design.UITypeEditor
        Public Overrides Function GetEditStyle(ByVal context _
            As System.ComponentModel.ITypeDescriptorContext) _
                As System.Drawing.Design.UITypeEditorEditStyle
            Return System.Drawing.Design.UITypeEditorEditStyle.Modal
        End Function
        Public Overrides Function EditValue(ByVal context As  _
        System.ComponentModel.ITypeDescriptorContext, ByVal _
        provider As System.IServiceProvider, ByVal value As  _
        Object) As Object
            Dim ins As clsHanSheetInfo = CType(context.Instance, clsHanSheetInfo)
            If ins.ErrorList.Count > 0 Then
                Using frm As frmLabelError = New frmLabelError
                    With frm
                        .HanInfo = ins
                        .ShowDialog()
                    End With
                End Using
            End If
            Return value
        End Function
    End Class
#End Region
End Class
End Namespace
