' Renders a layout field's text into a cached bitmap buffer and then places that buffer on the
' target Graphics. field_draw_text rebuilds the buffer only when none exists or the Field draw
' flag is set, and it picks one of three paths: a table split by tabs and newlines, a single Win32
' DrawText call, or per-character TextOut that can first stroke an outline path. Each path renders
' unrotated text onto a temporary bitmap sized from a measurement, then translates to the point
' calculate_rotate leaves in pt0, rotates by mangle and copies the result into a new buffer sized
' from marea_o. GDI font handles are built from the field's font or from a column's format. They
' are selected into a device context only between GetHdc and ReleaseHdc, and the method that
' created them deletes them before it returns.
Namespace Luna
Partial Public Class clsLayoutField
    Implements System.IDisposable


    ''' <summary>
    ''' 文字フィールド描画。作り直すときは GDI の DrawText(TextDrawGdi)か文字単位(Uniscribe、禁則、縁取り)でバッファを作り、それを置く。
    ''' </summary>
    Private Function field_draw_text(ByVal g As System.Drawing.Graphics) As Boolean
        ' The cached bitmap is reused as long as it exists and the Field bit is clear; this method
        ' reads mdraw_flag but never clears that bit.
        If Me.mbitmap_buffer Is Nothing OrElse (mdraw_flag And enDrawFlag.Field) <> 0 Then
            Dim ok As Boolean
            ' A positive column count always selects the table path, whatever mtext_draw_gdi says;
            ' the GDI flag only chooses between the other two.
            If mtext_column > 0 Then
                ok = field_draw_text_table(g)
            ElseIf mtext_draw_gdi Then
                ok = field_draw_text_type1_GDI_DrawText(g)
            Else
                ok = field_draw_text_type1_GDI_Outline(g)
            End If
            If Not ok Then
                ' 空の文字などで作れなければ前の画像は残さない
                If Me.mbitmap_buffer IsNot Nothing Then Me.mbitmap_buffer.Dispose()
                Me.mbitmap_buffer = Nothing
                ' Returning False here skips draw_bitmap_buffer, so nothing is drawn for this
                ' field until a later rebuild succeeds.
                Return False
            End If
        End If
        ' Reached both after a rebuild and when the cache is reused; the buffer is placed at
        ' mfield_size with a left-bottom origin and no offset.
        Return draw_bitmap_buffer(g, mfield_size, System.Drawing.PointF.Empty, enDrawOrgin.orgLeftBottom)
    End Function

    ''' <summary>
    ''' カラム指定の文字(表)。行は改行、列はタブで分ける。列の書体・揃え・書式・幅は TabFormat(無ければフィールドの書体と測った幅)、
    ''' TextGridLine なら罫線で囲む。左上を原点に回転してバッファに描く。
    ''' </summary>
    Private Function field_draw_text_table(ByVal g As System.Drawing.Graphics) As Boolean
        ' Called before mtext_matrix is read; the string it returns is not used on this path.
        PreProcessedText()
        ' An empty matrix returns False, which makes field_draw_text dispose the previous buffer.
        If mtext_matrix Is Nothing OrElse mtext_matrix.Length = 0 Then Return False
        Dim rows As Integer = mtext_matrix.GetLength(0), cols As Integer = mtext_matrix.GetLength(1)
        Dim tabs() As Single = tab_stops_pixel()
        Dim cu As System.Globalization.CultureInfo = mdraw_layout.Culture
        Dim cells(rows - 1, cols - 1) As String
        Dim fmts(cols - 1) As clsLayoutFormat
        Dim widths(cols - 1) As Integer, heights(rows - 1) As Integer
        For c As Integer = 0 To cols - 1
            ' A column gets a format only if the TabFormat array has an entry at that index; later
            ' columns keep Nothing and use the field's own font and alignment.
            If mtext_tabs_format IsNot Nothing AndAlso c < mtext_tabs_format.Length Then fmts(c) = mtext_tabs_format(c)
            ' A tab stop sets a fixed width that CInt rounds; for example, 120.6 pixels becomes
            ' 121.
            If c < tabs.Length Then widths(c) = CInt(tabs(c))
        Next
        For r As Integer = 0 To rows - 1
            For c As Integer = 0 To cols - 1
                cells(r, c) = If(mtext_matrix(r, c), "")
                ' Formatting happens before measuring, so column widths and row heights reflect
                ' the formatted text, not the raw cell value.
                If fmts(c) IsNot Nothing Then cells(r, c) = fmts(c).Format(cells(r, c), False, cu, mparent_label)
                Dim sz As Size = table_cell_measure(g, fmts(c), cells(r, c))
                ' Only columns without a positive tab stop grow to fit their widest cell. Example:
                ' with tabs {100, 0}, a 140-pixel cell in column 0 stays 100 wide, while column 1
                ' takes its widest cell.
                If c >= tabs.Length OrElse tabs(c) <= 0 Then widths(c) = Math.Max(widths(c), sz.Width)
                ' Empty cells measure as Size.Empty, so a row whose cells are all empty gets
                ' height 0 and takes no vertical space.
                heights(r) = Math.Max(heights(r), sz.Height)
            Next
        Next
        Dim bmp As Bitmap
        Try
            ' The extra pixel keeps the grid's right and bottom edges inside the bitmap, because
            ' DrawRectangle puts a rectangle's right edge at x + width. If the sizes are rejected,
            ' the method returns False and the old buffer is discarded.
            bmp = New Bitmap(widths.Sum + 1, heights.Sum + 1)
        Catch ex As System.Exception
            Return False
        End Try
        Using gr As Graphics = Graphics.FromImage(bmp)
            gr.Clear(RawBackColor)
            Dim y As Integer = 0
            For r As Integer = 0 To rows - 1
                Dim x As Integer = 0
                For c As Integer = 0 To cols - 1
                    ' Cells are laid out left to right and top to bottom. Each one spans its
                    ' column's width and its row's height, starting where the previous cell ended.
                    Dim rc As New System.Drawing.Rectangle(x, y, widths(c), heights(r))
                    If cells(r, c).Length > 0 Then
                        ' The font choice repeats the rule in table_cell_measure, so each cell is
                        ' drawn with the same font it was measured with.
                        If fmts(c) Is Nothing OrElse fmts(c).FontName Is Nothing OrElse fmts(c).FontName.Length = 0 Then
                            gdi_draw_string(gr, cells(r, c), mfont_name, mfont_size, mfont_style, rc, StringFormatFlags.MeasureTrailingSpaces, mtext_alignment)
                        Else
                            gdi_draw_string(gr, cells(r, c), fmts(c).FontName, fmts(c).FontSize, fmts(c).FontStyle, rc, StringFormatFlags.MeasureTrailingSpaces, fmts(c).TextAlignment)
                        End If
                    End If
                    If mtext_grid_line Then
                        ' The grid thickness is converted to pixels with a floor of 1. Every cell
                        ' draws its own full rectangle, so neighbouring cells draw their shared
                        ' edges twice.
                        Using pen As New Pen(RawForeColor, Math.Max(1.0F, ScaleXtoPixel(mtext_grid_bold)))
                            gr.DrawRectangle(pen, rc)
                        End Using
                    End If
                    x += widths(c)
                Next
                y += heights(r)
            Next
        End Using
        Dim pt0 As System.Drawing.Point
        ' Unlike the other two paths, the table uses a left-top origin, which matches bitmap
        ' coordinates where y grows downward.
        calculate_rotate(pt0, bmp.Size, System.Drawing.PointF.Empty, enDrawOrgin.orgLeftTop)
        If Me.mbitmap_buffer IsNot Nothing Then Me.mbitmap_buffer.Dispose()
        ' Each side is at least 1 so the Bitmap constructor never gets a zero dimension.
        Me.mbitmap_buffer = New Bitmap(Math.Max(1, marea_o.Width), Math.Max(1, marea_o.Height))
        Using gr2 As Graphics = Graphics.FromImage(Me.mbitmap_buffer)
            gr2.Clear(RawBackColor)
            ' Translating before rotating makes pt0 the pivot, so the table's top-left corner
            ' lands on pt0 and the rest turns around it by mangle degrees.
            gr2.TranslateTransform(pt0.X, pt0.Y)
            gr2.RotateTransform(mangle)
            gr2.DrawImage(bmp, New System.Drawing.Rectangle(0, 0, bmp.Width, bmp.Height))
        End Using
        bmp.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Measures one cell for the table path. It uses the field's font and alignment unless the
    ''' column format names a font. Empty text returns Size.Empty right away, so an empty cell never
    ''' widens a column or heightens a row.
    ''' </summary>
    Private Function table_cell_measure(ByVal g As Graphics, ByVal fmt As clsLayoutFormat, ByVal txt As String) As Size
        If txt.Length = 0 Then Return System.Drawing.Size.Empty
        If fmt Is Nothing OrElse fmt.FontName Is Nothing OrElse fmt.FontName.Length = 0 Then
            Return gdi_measure_text_2(g, txt, mfont_name, mfont_size, mfont_style, mtext_alignment, System.Drawing.Size.Empty)
        End If
        Return gdi_measure_text_2(g, txt, fmt.FontName, fmt.FontSize, fmt.FontStyle, fmt.TextAlignment, System.Drawing.Size.Empty)
    End Function

    ''' <summary>
    ''' Draws the field as separately positioned characters. gdi_measure_string_ex supplies each
    ''' character's location and also produces the font handle used afterwards. When the outline
    ''' mode is not Body, the characters are first recorded as a path and stroked with OutlineColor.
    ''' The text bitmap is then rotated into the buffer. Returns False on empty measurement or on a
    ''' failed bitmap, and the font is deleted at FINISH either way.
    ''' </summary>
    Private Function field_draw_text_type1_GDI_Outline(ByVal g As System.Drawing.Graphics) As Boolean
        Dim res As Boolean = False
        Dim hFont As IntPtr = IntPtr.Zero
        Dim sz As System.Drawing.SizeF
        Dim rct0 As System.Drawing.RectangleF
        Dim pt0 As System.Drawing.Point
        Dim tm_rct As System.Drawing.RectangleF = Nothing
        Dim tm_lines As Integer = 0
        Dim tm_info() As clsMeasureCharacterRanges.stMeasureStringInfo


        Dim txt As String = PreProcessedText()
        Dim ghdc As IntPtr
        Dim hFontOld As IntPtr = IntPtr.Zero

        ReDim tm_info(-1)
        tm_lines = 0

        Dim sz_frame As Size = Me.mscaled_size
        Dim frm_fmt As StringFormatFlags = StringFormatFlags.MeasureTrailingSpaces
        rct0 = RectangleF.Empty

        ' A zero frame side falls back to the larger side of mdraw_bounds. Example: with both
        ' sides zero and bounds of 300x120, the frame becomes 300x300 with NoWrap. A zero width
        ' alone also adds NoWrap. A zero height alone keeps wrapping.
        Dim sz_half As Integer = Math.Max(mdraw_bounds.Width, mdraw_bounds.Height)
        If sz_frame.IsEmpty = True Then
            sz_frame = New System.Drawing.Size(sz_half, sz_half)
            frm_fmt = frm_fmt Or StringFormatFlags.NoWrap
        ElseIf sz_frame.Width = 0 Then
            sz_frame.Width = sz_half
            frm_fmt = frm_fmt Or StringFormatFlags.NoWrap
        ElseIf sz_frame.Height = 0 Then
            sz_frame.Height = sz_half
        End If

        ' The outline thickness in pixels is added to both measured sides so the stroke, centred
        ' on each glyph edge, still fits in the bitmap.
        Dim ol_sz As Integer = ScaleXtoPixel(OutlineBold)
        ' This device context is used only to measure text; it is released before anything is
        ' drawn, and g is not drawn on here.
        ghdc = g.GetHdc
        rct0 = gdi_measure_string_ex(ghdc, txt, sz_frame, frm_fmt, Me.mtext_alignment, tm_lines, hFont, tm_info)
        rct0.Width += ol_sz
        rct0.Height += ol_sz
        g.ReleaseHdc(ghdc)

        ' Nothing measured jumps to FINISH with res still False, so field_draw_text then discards
        ' the old buffer.
        If tm_info.Length = 0 Then GoTo FINISH
        If rct0.IsEmpty = True Then GoTo FINISH

        Dim offy As Single = 0
        ' Vertical alignment applies only when the field has an explicit height. Example: frame
        ' height 100 and text height 40 give offy 30 and height 70 when centred, or offy 60 and
        ' height 100 when bottom-aligned.
        If mscaled_size.Height > 0 Then
            Select Case Me.mtext_alignment
                Case clsLayoutFormat.enAlignment.LeftTop, _
                    clsLayoutFormat.enAlignment.CenterTop, _
                    clsLayoutFormat.enAlignment.RightTop
                    '何もしない 

                Case clsLayoutFormat.enAlignment.LeftCenter, _
                    clsLayoutFormat.enAlignment.CenterCenter, _
                    clsLayoutFormat.enAlignment.RightCenter

                    offy = (sz_frame.Height - rct0.Height) / 2
                    rct0.Height = sz_frame.Height - offy

                Case clsLayoutFormat.enAlignment.LeftBottom, _
                    clsLayoutFormat.enAlignment.CenterBottom, _
                    clsLayoutFormat.enAlignment.RightBottom

                    offy = sz_frame.Height - rct0.Height
                    rct0.Height = sz_frame.Height
            End Select
        End If


        Dim bmp As Bitmap
        Dim gr As Graphics

        Try
            ' CInt rounds the measured size; if the constructor rejects it, control goes to FINISH
            ' and no buffer is built.
            bmp = New System.Drawing.Bitmap(CInt(rct0.Width), CInt(rct0.Height))

        Catch ex As System.Exception
            '何もしない
            GoTo FINISH
        End Try


        gr = Graphics.FromImage(bmp)

        ghdc = gr.GetHdc
        ' The font from measuring is selected into the bitmap's own device context, and the
        ' previous font is kept to restore before release.
        Dim ghfont_old As IntPtr = GDI.SelectObject(ghdc, hFont)

        Dim hbr As IntPtr
        ' The brush exists only for this fill and is deleted right after it, so no GDI brush
        ' outlives the call.
        hbr = GDI.CreateSolidBrush(GDI.ColorToCOLORREF(RawBackColor))
        GDI.FillRect(ghdc, New System.Drawing.Rectangle(0, 0, bmp.Width, bmp.Height), hbr)
        GDI.DeleteObject(hbr)
        hbr = IntPtr.Zero

        ' Transparent mode stops TextOut from painting character backgrounds over the fill or over
        ' the outline already stroked.
        GDI.SetBkMode(ghdc, BackgroundMode.TRANSPARENT)
        GDI.SetMapMode(ghdc, MapMode.TEXT)
        GDI.SetTextColor(ghdc, GDI.ColorToCOLORREF(RawForeColor))

        Dim minfo As clsMeasureCharacterRanges.stMeasureStringInfo
        Dim mpt As New System.Drawing.PointF(0, 0)
        Dim mstr As String

        ' Every character shifts by the same amount. Horizontally the shift is two pixels per unit
        ' of rct0.X below 1, plus half the outline; vertically it is offy plus half the outline.
        ' Example: with rct0.X at 0 and ol_sz at 4, x moves by 4 and y by offy + 2.
        Dim tmo As New System.Drawing.SizeF(-(rct0.X - 1) * 2 + ol_sz \ 2, offy + ol_sz \ 2)

        ' Between BeginPath and EndPath, TextOut records the glyph shapes into the path instead of
        ' painting them; StrokePath then draws only their edges.
        If Me.MyFace.OutlineMode <> clsLabel.clsLabelFace.enOutlineMode.Body Then
            GDI.BeginPath(ghdc)
            For Each minfo In tm_info
                mpt = PointF.Add(minfo.CharLocation, tmo)
                mstr = minfo.chr.ToString
                GDI.TextOut(ghdc, mpt.X, mpt.Y, mstr, mstr.Length)
            Next
            GDI.EndPath(ghdc)

            ' The pen width is ol_sz pixels. The pen is selected only for StrokePath, then swapped
            ' back and deleted.
            Dim hpen As IntPtr = GDI.CreatePen(GDI.PenStyle.PS_SOLID, ol_sz, GDI.ColorToCOLORREF(Me.OutlineColor))

            Dim hpen_old As IntPtr = GDI.SelectObject(ghdc, hpen)
            GDI.StrokePath(ghdc)
            GDI.SelectObject(ghdc, hpen_old)
            GDI.DeleteObject(hpen)
            hpen = IntPtr.Zero
            hpen_old = IntPtr.Zero
        End If

        ' Glyph bodies are painted after the stroke, so they sit on top of its inner half; in Body
        ' mode only this loop runs.
        For Each minfo In tm_info
            mpt = PointF.Add(minfo.CharLocation, tmo)
            mstr = minfo.chr.ToString

            GDI.TextOut(ghdc, mpt.X, mpt.Y, mstr, mstr.Length)
        Next

        ' The original font is restored before release, but hFont itself stays owned here until
        ' FINISH deletes it.
        GDI.SelectObject(ghdc, ghfont_old)
        gr.ReleaseHdc(ghdc)
        gr.Dispose()
        gr = Nothing

        Dim sz_org As System.Drawing.SizeF = rct0.Size

        pt0 = New System.Drawing.Point(0, 0)
        Dim ofs As New System.Drawing.PointF(0, 0)
        ' Multi-line text, known from the measured line count or from any LF in the text, moves y
        ' by the whole height minus the first character's height, converted from pixels. Both
        ' branches move x back by half of OutlineBold. They nudge y by half of it in opposite
        ' directions.
        If tm_lines > 1 OrElse txt.IndexOf(vbLf) >= 0 Then
            ofs.Y = ScaleYfromPixel(rct0.Height - tm_info(0).rct.Height)
            ofs.X -= Me.OutlineBold / 2
            ofs.Y -= Me.OutlineBold / 2
        Else
            ofs.X -= Me.OutlineBold / 2
            ofs.Y += Me.OutlineBold / 2
        End If

        calculate_rotate(pt0, sz_org, ofs)

        ' The old buffer is disposed before the new one is made. If construction fails, the field
        ' is left with no buffer and the method returns False.
        If Me.mbitmap_buffer Is Nothing = False Then
            Me.mbitmap_buffer.Dispose()
            Me.mbitmap_buffer = Nothing
        End If

        Try
            Me.mbitmap_buffer = New System.Drawing.Bitmap(marea_o.Width, marea_o.Height)
        Catch ex As System.Exception
            GoTo FINISH
        End Try

        Dim gr2 As Graphics = Graphics.FromImage(Me.mbitmap_buffer)


        With gr2
            .ResetTransform()
            .Clear(RawBackColor)

            .TranslateTransform(pt0.X, pt0.Y)
            .RotateTransform(mangle)

            ' Smoothing is copied from the target Graphics, so the rotated copy matches how g
            ' draws images.
            .SmoothingMode = g.SmoothingMode
            ' The text bitmap is drawn at its own size, so the rotation only turns it and never
            ' scales it.
            Dim rct_draw As New System.Drawing.Rectangle(0, 0, CInt(sz_org.Width), CInt(sz_org.Height))
            .DrawImage(bmp, rct_draw)
        End With
        gr2.Dispose()
        gr2 = Nothing

        bmp.Dispose()
        bmp = Nothing

        res = True

FINISH:

        ' Every exit path, including each GoTo, passes here, so the measured font is always
        ' deleted.
        If hFont <> IntPtr.Zero Then
            GDI.DeleteObject(hFont)
            hFont = IntPtr.Zero
        End If

        Return res
    End Function


    ''' <summary>
    ''' Draws the field with Win32 DrawText: words wrap at the frame width and ampersands print as
    ''' themselves. The text is sized with DT_CALCRECT, rendered into a temporary bitmap and rotated
    ''' into the buffer. No outline is drawn. Any exception inside the drawing block is swallowed,
    ''' leaving res False.
    ''' </summary>
    Private Function field_draw_text_type1_GDI_DrawText(ByVal g As System.Drawing.Graphics) As Boolean
        Dim res As Boolean = False
        Dim hFontOld As IntPtr = IntPtr.Zero

        Dim hfont As IntPtr = IntPtr.Zero

        Dim txt As String = PreProcessedText()
        Dim rct0 As System.Drawing.RectangleF
        Dim pt0 As System.Drawing.Point

        Dim sz_frame As Size = Me.mscaled_size
        Dim tm_height As Integer
        rct0 = System.Drawing.RectangleF.Empty

        Dim draw_fmt As UInteger = DrawTextFormatFlags.DT_WORDBREAK Or DrawTextFormatFlags.DT_NOPREFIX
        Dim sz_half As Integer = Math.Max(mdraw_bounds.Width, mdraw_bounds.Height)
        ' The frame falls back the same way as on the outline path, but no flag turns off word
        ' wrapping here.
        If sz_frame.IsEmpty = True Then
            sz_frame = New System.Drawing.Size(sz_half, sz_half)
        ElseIf sz_frame.Width = 0 Then
            sz_frame.Width = sz_half
        ElseIf sz_frame.Height = 0 Then
            sz_frame.Height = sz_half
        End If

        Dim ghdc As IntPtr = g.GetHdc
        ' Scale 1 means the font follows mfont_size and mdraw_scale with no extra factor.
        hfont = gdi_create_font(ghdc, 1)

        If hfont <> IntPtr.Zero Then
            hFontOld = GDI.SelectObject(ghdc, hfont)
        End If

        GDI.SetMapMode(ghdc, MapMode.TEXT)

        Select Case mtext_alignment
            Case clsLayoutFormat.enAlignment.LeftTop, _
                clsLayoutFormat.enAlignment.LeftCenter, _
                clsLayoutFormat.enAlignment.LeftBottom
                draw_fmt = draw_fmt Or DrawTextFormatFlags.DT_LEFT
            Case clsLayoutFormat.enAlignment.CenterTop, clsLayoutFormat.enAlignment.CenterCenter, _
                clsLayoutFormat.enAlignment.CenterBottom
                draw_fmt = draw_fmt Or DrawTextFormatFlags.DT_CENTER
            Case clsLayoutFormat.enAlignment.RightTop, clsLayoutFormat.enAlignment.RightCenter, _
                clsLayoutFormat.enAlignment.RightBottom
                draw_fmt = draw_fmt Or DrawTextFormatFlags.DT_RIGHT
        End Select


        Dim tm_rct As System.Drawing.Rectangle
        tm_rct.Size = sz_frame
        ' Measuring a short fixed string gives the height of one line, which is later compared
        ' against the real text's height to detect wrapping.
        GDI.DrawText(ghdc, "ABC", -1, tm_rct, DrawTextFormatFlags.DT_CALCRECT Or draw_fmt)
        tm_height = tm_rct.Height

        tm_rct.Size = sz_frame
        ' With DT_CALCRECT, DrawText paints nothing; it resizes tm_rct to the space the text needs
        ' within the frame width, and wrapped lines add height.
        GDI.DrawText(ghdc, txt, -1, tm_rct, DrawTextFormatFlags.DT_CALCRECT Or draw_fmt)

        If hFontOld <> IntPtr.Zero Then
            GDI.SelectObject(ghdc, hFontOld)
        End If

        g.ReleaseHdc(ghdc)

        ' Text wider than the frame is reported to the parent label as an error, but drawing
        ' continues.
        If tm_rct.Width > sz_frame.Width Then
            ParentLabel.ErrorListAdd(True, Me, clsMessage.Text("文字列が表示範囲を超えました"))
        End If

        ' An explicit width or height keeps the frame's size; a zero one takes the measured size
        ' instead.
        rct0.Width = If(mscaled_size.Width = 0, CSng(tm_rct.Width), sz_frame.Width)
        rct0.Height = If(mscaled_size.Height = 0, CSng(tm_rct.Height), sz_frame.Height)

        ' Centre and right alignment keep the full width so DrawText can place the text inside it.
        ' Any other alignment shrinks the width to the text. Example: a frame 200 wide with text
        ' 80 wide, right-aligned, gives a 200-wide bitmap with the text at x 120 to 200.
        Select Case mtext_alignment
            Case clsLayoutFormat.enAlignment.CenterTop, clsLayoutFormat.enAlignment.CenterCenter, _
                clsLayoutFormat.enAlignment.CenterBottom
            Case clsLayoutFormat.enAlignment.RightTop, clsLayoutFormat.enAlignment.RightCenter, _
                clsLayoutFormat.enAlignment.RightBottom
            Case Else
                rct0.Width = tm_rct.Width
        End Select

        ' DT_VCENTER and DT_BOTTOM take effect only with DT_SINGLELINE, so they are added only
        ' when the text has no CR LF pair. A lone LF does not block them. Top and other alignments
        ' clip the height to the smaller of frame and text.
        Select Case mtext_alignment
            Case clsLayoutFormat.enAlignment.LeftCenter, _
                clsLayoutFormat.enAlignment.CenterCenter, _
                clsLayoutFormat.enAlignment.RightCenter
                If txt.Contains(ControlChars.CrLf) = False Then
                    draw_fmt = draw_fmt Or DrawTextFormatFlags.DT_VCENTER Or DrawTextFormatFlags.DT_SINGLELINE
                End If

            Case clsLayoutFormat.enAlignment.LeftBottom, _
                clsLayoutFormat.enAlignment.CenterBottom, _
                clsLayoutFormat.enAlignment.RightBottom
                If txt.Contains(ControlChars.CrLf) = False Then
                    draw_fmt = draw_fmt Or DrawTextFormatFlags.DT_BOTTOM Or DrawTextFormatFlags.DT_SINGLELINE
                End If
            Case Else
                rct0.Height = If(sz_frame.Height < tm_rct.Height, sz_frame.Height, tm_rct.Height)
        End Select

        ' Text that is empty or only whitespace ends here with res False, after the measuring
        ' device context was already released.
        If txt.Trim.Length = 0 Then GoTo FINISH
        If rct0.Size.IsEmpty = True Then GoTo FINISH

        Dim bmp As Bitmap
        Dim gr As Graphics

        Try
            ' CInt rounds each side; a rejected size throws to the outer Catch, which leaves res
            ' False and still reaches FINISH.
            bmp = New System.Drawing.Bitmap(CInt(rct0.Width), CInt(rct0.Height))

            Try
                gr = Graphics.FromImage(bmp)
                ghdc = gr.GetHdc()
                Dim hbr As IntPtr
                hbr = GDI.CreateSolidBrush(GDI.ColorToCOLORREF(RawBackColor))
                GDI.FillRect(ghdc, New System.Drawing.Rectangle(0, 0, bmp.Width, bmp.Height), hbr)
                GDI.DeleteObject(hbr)

                GDI.SetBkMode(ghdc, BackgroundMode.TRANSPARENT)
                GDI.SetMapMode(ghdc, MapMode.TEXT)
                GDI.SetTextColor(ghdc, GDI.ColorToCOLORREF(RawForeColor))


                Dim mpt As New System.Drawing.PointF(0, 0)
                Dim ofs As New System.Drawing.SizeF(-(rct0.X - 1) * 2, 0)

                ' The same font handle is selected again, this time into the bitmap's device
                ' context, because selection does not carry over between device contexts.
                If hfont <> IntPtr.Zero Then
                    hFontOld = GDI.SelectObject(ghdc, hfont)
                Else
                    hFontOld = IntPtr.Zero
                End If

                ' Rectangle.Ceiling rounds up any fractional size, and the rectangle starts at
                ' 0,0, so DrawText uses the whole bitmap.
                GDI.DrawText(ghdc, txt, -1, Rectangle.Ceiling(rct0), draw_fmt)

                If hFontOld <> IntPtr.Zero Then
                    GDI.SelectObject(ghdc, hFontOld)
                End If

                gr.ReleaseHdc(ghdc)
                gr.Dispose()
                gr = Nothing

                Dim sz_org As System.Drawing.SizeF = rct0.Size

                pt0 = New System.Drawing.Point(0, 0)
                Dim ofs2 As New System.Drawing.PointF(0, 0)
                ' An LF in the text, or a measured height above one line, moves y by the extra
                ' height in layout units. Example: with a line height of 20 and a bitmap height of
                ' 60, the offset is ScaleYfromPixel(40).
                If txt.IndexOf(vbLf) >= 0 OrElse tm_rct.Height > tm_height Then
                    ofs2.Y = ScaleYfromPixel(rct0.Height - tm_height)
                End If
                calculate_rotate(pt0, sz_org, ofs2)

                If Me.mbitmap_buffer Is Nothing = False Then
                    Me.mbitmap_buffer.Dispose()
                    Me.mbitmap_buffer = Nothing
                End If

                ' This step has no local check; a failure here is caught by the outer Catch and
                ' leaves the field with no buffer.
                Me.mbitmap_buffer = New System.Drawing.Bitmap(marea_o.Width, marea_o.Height)
                Using gr2 As Graphics = Graphics.FromImage(Me.mbitmap_buffer)

                    With gr2
                        .ResetTransform()
                        .Clear(RawBackColor)

                        .TranslateTransform(pt0.X, pt0.Y)
                        .RotateTransform(mangle)

                        .SmoothingMode = g.SmoothingMode
                        Dim rct_draw As New System.Drawing.Rectangle(0, 0, CInt(sz_org.Width), CInt(sz_org.Height))
                        .DrawImage(bmp, rct_draw)
                    End With
                End Using

                res = True

            Finally
                ' The Finally disposes the temporary bitmap whether or not the buffer was built.
                If bmp Is Nothing = False Then
                    bmp.Dispose()
                End If
                bmp = Nothing
            End Try

        Catch ex As System.Exception


        End Try

FINISH:

        ' Deletes the font on success, on the whitespace exit and after a swallowed exception
        ' alike.
        If hfont <> IntPtr.Zero Then
            GDI.DeleteObject(hfont)
            hfont = IntPtr.Zero
        End If

        Return res
    End Function


    ''' <summary>
    ''' Builds a GDI font from the field's own font settings. It also overwrites the shared
    ''' mtext_measure_* fields with the LOGFONT, the font size and the scale. The caller owns the
    ''' returned handle and must DeleteObject it. The negative height asks GDI for character height
    ''' rather than cell height. Example: a font height of 10, mdraw_scale.Y of 2.5 and scale 1 give
    ''' an lfHeight of -25. The angle fields stay 0, so text is never rotated at the font level.
    ''' </summary>
    Private Function gdi_create_font(ByVal hdc As IntPtr, ByVal scale As Single) As IntPtr
        Dim hfont As IntPtr = IntPtr.Zero

        Me.mtext_measure_logfont = New clsFont.LOGFONT
        Me.mtext_measure_font_size = Me.mfont_size
        Me.mtext_measure_draw_scale = scale

        mtext_measure_logfont.lfHeight = -CInt(Me.mfont_size.Height * Me.mdraw_scale.Y * scale)
        mtext_measure_logfont.lfWidth = CInt(Me.mfont_size.Width * Me.mdraw_scale.X * scale)
        mtext_measure_logfont.lfEscapement = 0
        mtext_measure_logfont.lfOrientation = 0
        ' Bold maps to weight 800; otherwise the weight is 0.
        mtext_measure_logfont.lfWeight = If((Me.mfont_style And FontStyle.Bold) <> 0, 800, 0)
        mtext_measure_logfont.lfItalic = If((Me.mfont_style And FontStyle.Italic) <> 0, 1, 0)
        mtext_measure_logfont.lfUnderline = If((Me.mfont_style And FontStyle.Underline) <> 0, 1, 0)
        mtext_measure_logfont.lfStrikeOut = If((Me.mfont_style And FontStyle.Strikeout) <> 0, 1, 0)
        mtext_measure_logfont.lfCharSet = FontCharSet.DEFAULT
        mtext_measure_logfont.lfOutPrecision = FontPrecision.OUT_TT_PRECIS
        mtext_measure_logfont.lfClipPrecision = FontClipPrecision.CLIP_DEFAULT_PRECIS
        ' Quality follows the parent label's printer rendering hint through gdi_font_quality.
        mtext_measure_logfont.lfQuality = gdi_font_quality(Me.mparent_label.PrinterInfo.TextRenderingHint)
        mtext_measure_logfont.lfPitchAndFamily = 0

        '単一イメージSingleImageの場合のためのフォント名の解決
        mtext_measure_logfont.lfClipPrecision = FontClipPrecision.CLIP_DEFAULT_PRECIS
        mtext_measure_logfont.lfFaceName = Me.mfont_name

        hfont = GDI.CreateFontIndirect(mtext_measure_logfont)

        Return hfont
    End Function

    ''' <summary>
    ''' Builds a font for an explicit name, size and style, such as a table column's format. The
    ''' extra scale is fixed at 1, and the angle in degrees is stored in tenths for both escapement
    ''' and orientation; for example, 90 becomes 900. This overload also overwrites the shared
    ''' mtext_measure_* fields.
    ''' </summary>
    Private Function gdi_create_font(ByVal hdc As IntPtr, ByVal fname As String, ByVal fsize As SizeF, ByVal fstyle As System.Drawing.FontStyle, ByVal angle As Single) As IntPtr
        Dim hfont As IntPtr = IntPtr.Zero


        Me.mtext_measure_logfont = New clsFont.LOGFONT
        Me.mtext_measure_font_size = fsize
        Me.mtext_measure_draw_scale = 1

        mtext_measure_logfont.lfHeight = -CInt(fsize.Height * Me.mdraw_scale.Y)
        mtext_measure_logfont.lfWidth = CInt(fsize.Width * Me.mdraw_scale.X)
        mtext_measure_logfont.lfEscapement = CInt(angle * 10)
        mtext_measure_logfont.lfOrientation = mtext_measure_logfont.lfEscapement
        mtext_measure_logfont.lfWeight = If((fstyle And FontStyle.Bold) <> 0, 800, 0)
        mtext_measure_logfont.lfItalic = If((fstyle And FontStyle.Italic) <> 0, 1, 0)
        mtext_measure_logfont.lfUnderline = If((fstyle And FontStyle.Underline) <> 0, 1, 0)
        mtext_measure_logfont.lfStrikeOut = If((fstyle And FontStyle.Strikeout) <> 0, 1, 0)
        mtext_measure_logfont.lfCharSet = FontCharSet.DEFAULT
        mtext_measure_logfont.lfOutPrecision = FontPrecision.OUT_TT_PRECIS
        mtext_measure_logfont.lfClipPrecision = FontClipPrecision.CLIP_DEFAULT_PRECIS
        mtext_measure_logfont.lfQuality = gdi_font_quality(Me.mparent_label.PrinterInfo.TextRenderingHint)
        mtext_measure_logfont.lfPitchAndFamily = 0

        '単一イメージSingleImageの場合のためのフォント名の解決
        mtext_measure_logfont.lfClipPrecision = FontClipPrecision.CLIP_DEFAULT_PRECIS
        mtext_measure_logfont.lfFaceName = fname

        hfont = GDI.CreateFontIndirect(mtext_measure_logfont)

        Return hfont
    End Function


    ''' <summary>
    ''' Returns 3 for the two single-bit-per-pixel rendering hints and 5 for every other hint.
    ''' </summary>
    Private Function gdi_font_quality(ByVal tr As System.Drawing.Text.TextRenderingHint) As Byte
        Dim quality As Byte = 5

        Select Case tr
            Case Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit, _
                Drawing.Text.TextRenderingHint.SingleBitPerPixel

                quality = 3

            Case Else

        End Select

        Return quality
    End Function

    ''' <summary>
    ''' Draws one string inside rct on grp, one character at a time with TextOut, and is used for
    ''' each table cell. The font is created with angle 0 because the whole table is rotated later.
    ''' Vertical alignment is applied within rct's height. The finished bitmap is drawn unscaled at
    ''' rct's top-left, and the font is deleted at FINISH.
    ''' </summary>
    Private Sub gdi_draw_string(ByVal grp As System.Drawing.Graphics, ByVal txt As String, ByVal fname As String, ByVal fsize As System.Drawing.SizeF, ByVal fstyle As System.Drawing.FontStyle, ByVal rct As System.Drawing.RectangleF, ByVal fmt As System.Drawing.StringFormatFlags, ByVal align As clsLayoutFormat.enAlignment)
        Dim hFont As IntPtr = IntPtr.Zero
        Dim hFontOld As IntPtr = IntPtr.Zero
        Dim sz As System.Drawing.SizeF
        Dim rct0 As System.Drawing.RectangleF
        Dim pt0 As System.Drawing.Point

        Dim tm_rct As System.Drawing.RectangleF = Nothing
        Dim tm_lines As Integer = 0
        Dim tm_info() As clsMeasureCharacterRanges.stMeasureStringInfo

        ReDim tm_info(-1)
        tm_lines = 0
        ' SizeF.ToSize truncates, so a cell 80.9 wide is measured and aligned as 80.
        Dim sz_frame As Size = rct.Size.ToSize

        rct0 = System.Drawing.RectangleF.Empty
        Dim ghdc As IntPtr
        ghdc = grp.GetHdc
        hFont = gdi_create_font(ghdc, fname, fsize, fstyle, 0)

        If hFont <> IntPtr.Zero Then
            hFontOld = GDI.SelectObject(ghdc, hFont)
        End If

        GDI.SetMapMode(ghdc, MapMode.TEXT)

        ' The font is selected while measuring so that each character's position in tm_info
        ' matches the font TextOut will use.
        rct0 = gdi_measure_string(ghdc, txt, sz_frame, fmt, align, tm_lines, tm_info)

        If hFontOld <> IntPtr.Zero Then
            GDI.SelectObject(ghdc, hFontOld)
        End If

        grp.ReleaseHdc(ghdc)

        ' A cell with no measured characters draws nothing; grp is left untouched.
        If tm_info.Length = 0 Then GoTo FINISH
        If rct0.IsEmpty = True Then GoTo FINISH
        Dim offy As Single = 0
        ' This uses the same vertical offset rule as the outline path, without outline terms.
        ' Example: a cell 30 high with text 20 high, centred, gives offy 5 and a bitmap height of
        ' 25.
        Select Case align
            Case clsLayoutFormat.enAlignment.LeftTop, _
                clsLayoutFormat.enAlignment.CenterTop, _
                clsLayoutFormat.enAlignment.RightTop
                '何もしない 

            Case clsLayoutFormat.enAlignment.LeftCenter, _
                clsLayoutFormat.enAlignment.CenterCenter, _
                clsLayoutFormat.enAlignment.RightCenter

                offy = (sz_frame.Height - rct0.Height) / 2
                rct0.Height = sz_frame.Height - offy

            Case clsLayoutFormat.enAlignment.LeftBottom, _
                clsLayoutFormat.enAlignment.CenterBottom, _
                clsLayoutFormat.enAlignment.RightBottom

                offy = sz_frame.Height - rct0.Height
                rct0.Height = sz_frame.Height
        End Select

        Dim bmp As Bitmap
        Dim gr As Graphics

        Try
            bmp = New System.Drawing.Bitmap(CInt(rct0.Width), CInt(rct0.Height))
        Catch ex As System.Exception
            '何もしない
            GoTo FINISH
        End Try


        gr = Graphics.FromImage(bmp)

        ghdc = gr.GetHdc
        Dim ghfont_old As IntPtr = GDI.SelectObject(ghdc, hFont)

        Dim hbr As IntPtr
        hbr = GDI.CreateSolidBrush(GDI.ColorToCOLORREF(RawBackColor))
        GDI.FillRect(ghdc, New System.Drawing.Rectangle(0, 0, bmp.Width, bmp.Height), hbr)
        GDI.DeleteObject(hbr)

        GDI.SetBkMode(ghdc, BackgroundMode.TRANSPARENT)
        GDI.SetMapMode(ghdc, MapMode.TEXT)
        GDI.SetTextColor(ghdc, GDI.ColorToCOLORREF(RawForeColor))

        Dim minfo As clsMeasureCharacterRanges.stMeasureStringInfo
        Dim mpt As System.Drawing.PointF

        ' Horizontally each character moves two pixels per unit of rct0.X below 1, and vertically
        ' by offy; with rct0.X at 0 the horizontal shift is 2.
        Dim tmo As New System.Drawing.SizeF(-(rct0.X - 1) * 2, offy)
        For Each minfo In tm_info
            mpt = PointF.Add(minfo.CharLocation, tmo)
            GDI.TextOut(ghdc, mpt.X, mpt.Y, minfo.chr.ToString, minfo.chr.Length)
        Next

        GDI.SelectObject(ghdc, ghfont_old)
        gr.ReleaseHdc(ghdc)
        gr.Dispose()
        gr = Nothing

        ' The cell bitmap is drawn at rct's top-left with no scaling, and CInt rounds that
        ' position to whole pixels.
        grp.DrawImageUnscaled(bmp, CInt(rct.X), CInt(rct.Y))
        bmp.Dispose()
        bmp = Nothing


FINISH:

        If hFont <> IntPtr.Zero Then
            GDI.DeleteObject(hFont)
            hFont = IntPtr.Zero
        End If

    End Sub

    ''' <summary>
    ''' Finds the origin to translate to before rotating a box of size siz by mangle degrees, and
    ''' writes it to loc. The box corners are rotated with the sine and cosine of the angle and
    ''' truncated to whole pixels. The case is then chosen by the quadrant of the second corner. An
    ''' unknown orgmode leaves loc unchanged. Example: a left-bottom box of 100x40 gives loc (0, 0)
    ''' at 0 degrees and (40, 0) at 90 degrees.
    ''' </summary>
    Private Sub gdi_calculate_rotate(ByRef loc As System.Drawing.Point, ByVal siz As System.Drawing.SizeF, ByVal ofs As System.Drawing.PointF, Optional ByVal orgmode As enDrawOrgin = enDrawOrgin.orgLeftBottom)
        Dim angle As Double = Me.mangle * Math.PI / 180
        Dim s As Single = CSng(Math.Sin(angle))
        Dim c As Single = CSng(Math.Cos(angle))
        Dim pt0 As System.Drawing.Point

        Dim pts() As System.Drawing.PointF

        Dim i As Integer
        Dim pt0f As System.Drawing.PointF
        Select Case orgmode
            Case enDrawOrgin.orgLeftBottom
                ' The left-bottom case lists corners with y growing upward from the origin; the
                ' left-top case below uses negative heights for the same box.
                pts = New System.Drawing.PointF() {New System.Drawing.PointF(0.0!, 0.0!), _
                                        New System.Drawing.PointF(0, siz.Height), _
                                        New System.Drawing.PointF(siz.Width, siz.Height), _
                                        New System.Drawing.PointF(siz.Width, 0)}

            Case enDrawOrgin.orgLeftTop
                pts = New System.Drawing.PointF() {New System.Drawing.PointF(0.0!, 0.0!), _
                                        New System.Drawing.PointF(siz.Width, 0), _
                                        New System.Drawing.PointF(siz.Width, -siz.Height), _
                                        New System.Drawing.PointF(0, -siz.Height)}

            Case Else
                Exit Sub
        End Select

        For i = 0 To 3
            ' Each corner goes through x' = c·x + s·y and y' = -s·x + c·y, then Point.Truncate
            ' drops the fractions, so tiny floating residues such as cos 90° become 0.
            pt0f = New PointF(c * pts(i).X + s * pts(i).Y, -s * pts(i).X + c * pts(i).Y)
            pts(i) = Point.Truncate(pt0f)
        Next



        Dim xmax As Single = pts(0).X
        Dim xmin As Single = pts(0).X
        Dim ymax As Single = pts(0).Y
        Dim ymin As Single = pts(0).Y

        For i = 1 To 3
            If xmax < pts(i).X Then xmax = pts(i).X
            If xmin > pts(i).X Then xmin = pts(i).X
            If ymax < pts(i).Y Then ymax = pts(i).Y
            If ymin > pts(i).Y Then ymin = pts(i).Y
        Next

        ' Only the size of the rotated corners' bounding box is kept, rounded up by
        ' Rectangle.Ceiling; its width and height drive the quadrant cases below.
        Dim bnd As RectangleF = New RectangleF(0, 0, xmax - xmin, ymax - ymin)
        Dim area_r As System.Drawing.Rectangle = Rectangle.Ceiling(bnd)

        pt0 = New System.Drawing.Point(0, 0)
        Dim siz_ofs As New System.Drawing.SizeF(0, 0)

        Select Case orgmode
            Case enDrawOrgin.orgLeftBottom
                With pts(1)
                    'エリアの左下が原点
                    If .X >= 0 Then
                        If .Y >= 0 Then
                            '//第一象限 
                            pt0.X = CInt(.X)
                            siz_ofs.Height = .Y
                        Else
                            '//第四象限 
                            pt0.X = area_r.Right
                            pt0.Y = -CInt(.Y)
                            siz_ofs.Width = area_r.Width - .X
                        End If
                    Else
                        If .Y >= 0 Then
                            '第二象限
                            pt0.Y = CInt(area_r.Height - .Y)
                            siz_ofs.Width = -.X
                            siz_ofs.Height = area_r.Height
                        Else
                            '//第三象限 
                            pt0.X = CInt(area_r.Width + .X)
                            pt0.Y = area_r.Bottom
                            siz_ofs.Width = area_r.Width
                            siz_ofs.Height = area_r.Height + .Y
                        End If
                    End If
                End With

            Case enDrawOrgin.orgLeftTop
                With pts(1)
                    If .X >= 0 Then
                        '//第一象限
                        If .Y >= 0 Then
                            pt0.Y = CInt(.Y)
                            siz_ofs.Height = .Y
                        Else
                            '//第四象限  
                            pt0.X = CInt(area_r.Width - .X)
                            siz_ofs.Width = area_r.Width - .X
                        End If
                    Else
                        '//第二象限
                        If .Y >= 0 Then
                            pt0.X = CInt(-.X)
                            pt0.Y = area_r.Height
                            siz_ofs.Width = -.X
                            siz_ofs.Height = area_r.Height
                        Else
                            pt0.X = area_r.Width
                            pt0.Y = CInt(area_r.Height + .Y)
                            siz_ofs.Width = area_r.Width
                            siz_ofs.Height = area_r.Height + .Y
                        End If
                    End If

                End With

        End Select

        loc = pt0
    End Sub

    ''' <summary>
    ''' Measures str within siz and fills lines and info by reference. Alignment No goes to
    ''' gdi_measure_string1, which takes no alignment; every other value goes to gdi_measure_string2
    ''' with the alignment.
    ''' </summary>
    Private Function gdi_measure_string(ByVal ghdc As IntPtr, ByVal str As String, ByVal siz As System.Drawing.Size, ByVal fmt As System.Drawing.StringFormatFlags, ByVal align As clsLayoutFormat.enAlignment, ByRef lines As Integer, ByRef info() As clsMeasureCharacterRanges.stMeasureStringInfo) As System.Drawing.RectangleF
        If align = clsLayoutFormat.enAlignment.No Then
            Return gdi_measure_string1(ghdc, str, siz, fmt, lines, info)
        Else
            Return gdi_measure_string2(ghdc, str, siz, fmt, align, lines, info)
        End If
    End Function

End Class
End Namespace
