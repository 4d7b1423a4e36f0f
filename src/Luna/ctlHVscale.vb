' Draws a ruler-style scale into a bitmap shown by the picScale picture box, either horizontal or
' vertical, with tick marks and numeric labels. Each property setter stores its value and calls
' ScaleUpdate. ScaleUpdate creates or reuses the bitmap, works out how many pixels one unit takes
' from the client extent, margins, length and factor, and then hands off to one of three drawing
' routines. Those routines read pic_img, pic_length and pic_scale, which ScaleUpdate must set
' before any of them runs. Clicks on the picture box are passed on as the control's own click
' events.
Imports System.ComponentModel

Namespace Luna
Public Class ctlHVscale
    ''' <summary>
    ''' Direction that ScaleUpdate uses to choose between the horizontal routine and the two
    ''' vertical ones.
    ''' </summary>
    Private mstyle As enScaleStyle
    ''' <summary>
    ''' Number of scale units across the usable length; when mscale is positive, ScaleUpdate
    ''' overwrites it from the pixel length, so the getter then returns that derived value.
    ''' </summary>
    Private mlength As Single = 80
    ''' <summary>
    ''' Pixels per unit requested by the caller; 0 means pic_scale is derived from mlength instead.
    ''' </summary>
    Private mscale As Single
    ''' <summary>
    ''' Pixels left empty at the head (left or top); besides shrinking pic_length, it shifts every
    ''' tick position forward.
    ''' </summary>
    Private mmargin1 As Integer
    ''' <summary>
    ''' Pixels left empty at the tail; it only shrinks pic_length.
    ''' </summary>
    Private mmargin2 As Integer
    ''' <summary>
    ''' Pixel offset added to every tick position; a negative value moves the scale toward the head.
    ''' </summary>
    Private mscroll As Integer
    ''' <summary>
    ''' Unit spacing of the smallest tick; the setter keeps it above zero.
    ''' </summary>
    Private mstep As Single = 1
    Private malign As System.Drawing.ContentAlignment = ContentAlignment.BottomCenter
    Private mlinecolor As System.Drawing.Color = Color.Black
    Private mbackcolor As System.Drawing.Color
    Private mtextcolor As System.Drawing.Color
    Private mtextalign As System.Drawing.ContentAlignment = ContentAlignment.MiddleCenter
    Private mtextoffset As System.Drawing.Point
    Private mtextangle As Integer
    ''' <summary>
    ''' Bitmap that is drawn into and shown by picScale; it is kept between updates and replaced
    ''' only when the client size changes.
    ''' </summary>
    Private pic_img As System.Drawing.Image
    ''' <summary>
    ''' Client extent along the scale minus both margins.
    ''' </summary>
    Private pic_length As Integer
    ''' <summary>
    ''' Pixels per scale unit, computed as (pic_length - 1) / mlength so that unit mlength lands on
    ''' the last usable pixel.
    ''' </summary>
    Private pic_scale As Single

    Public Enum enScaleStyle
        Horizontal
        Vertical
    End Enum

    <DefaultValue(GetType(enScaleStyle), "Horizontal")> _
    <Category("acs拡張")> <Description("目盛りの方向")> _
    Public Property ScaleStyle() As enScaleStyle
        Get
            Return mstyle
        End Get
        Set(ByVal value As enScaleStyle)
            ' Unlike the other setters, this one redraws even when the value is unchanged.
            mstyle = value
            ScaleUpdate()
        End Set
    End Property

    <DefaultValue(GetType(Integer), "0")> _
    <Category("acs拡張")> <Description("目盛りの先頭部分マージン(ピクセル)")> _
    Public Property ScaleMarginHead() As Integer
        Get
            Return mmargin1
        End Get
        Set(ByVal value As Integer)
            If mmargin1 <> value Then
                mmargin1 = value
                ScaleUpdate()
            End If
        End Set
    End Property

    <DefaultValue(GetType(Integer), "0")> _
    <Category("acs拡張")> <Description("目盛りの末尾部分マージン(ピクセル)")> _
    Public Property ScaleMarginTail() As Integer
        Get
            Return mmargin2
        End Get
        Set(ByVal value As Integer)
            If mmargin2 <> value Then
                mmargin2 = value
                ScaleUpdate()
            End If
        End Set
    End Property

    <DefaultValue(GetType(Integer), "0")> _
    <Category("acs拡張")> <Description("目盛りのスクロール量(ピクセル)")> _
    Public Property ScaleScroll() As Integer
        Get
            Return mscroll
        End Get
        Set(ByVal value As Integer)
            If mscroll <> value Then
                mscroll = value
                ScaleUpdate()
            End If
        End Set
    End Property

    <DefaultValue(GetType(Single), "80")> _
    <Category("acs拡張")> <Description("目盛りの長さ")> _
    Public Property ScaleLength() As Single
        Get
            Return mlength
        End Get
        Set(ByVal value As Single)
            ' Lengths outside 10 to just under 1000 are ignored. Accepting a length clears mscale,
            ' so the length, not a factor, governs the next draw.
            If mlength <> value AndAlso value >= 10 AndAlso value < 1000 Then
                mlength = value
                mscale = 0
                ScaleUpdate()
            End If
        End Set
    End Property

    <DefaultValue(GetType(Single), "0")> _
    <Category("acs拡張")> <Description("目盛りのスケール係数")> _
    Public Property ScaleFactor() As Single
        Get
            Return mscale
        End Get
        Set(ByVal value As Single)
            ' A positive factor makes ScaleUpdate recompute the length from the pixel size on
            ' every update; setting 0 returns to a fixed length.
            If mscale <> value Then
                mscale = value
                ScaleUpdate()
            End If
        End Set
    End Property

    <DefaultValue(GetType(Single), "1")> _
    <Category("acs拡張")> <Description("最小目盛りの間隔")> _
    Public Property ScaleStep() As Single
        Get
            Return mstep
        End Get
        Set(ByVal value As Single)
            ' Zero or negative steps are ignored because the drawing loops advance by this step
            ' and must move forward.
            If mstep <> value AndAlso value > 0 Then
                mstep = value
                ScaleUpdate()
            End If
        End Set
    End Property

    <DefaultValue(GetType(System.Drawing.Color), "Black")> _
    <Category("acs拡張")> <Description("目盛り線色")> _
       Public Property ScaleLineColor() As Color
        Get
            Return mlinecolor
        End Get
        Set(ByVal value As Color)
            If mlinecolor <> value Then
                mlinecolor = value
                ScaleUpdate()
            End If
        End Set
    End Property

    <DefaultValue(GetType(System.Drawing.ContentAlignment), "BottomCenter")> _
    <Category("acs拡張")> <Description("目盛りの配置")> _
       Public Property ScaleAlignment() As System.Drawing.ContentAlignment
        Get
            Return Me.malign
        End Get
        Set(ByVal value As System.Drawing.ContentAlignment)
            ' TopCenter and BottomCenter suit the horizontal scale, MiddleLeft and MiddleRight the
            ' vertical one; anything else becomes BottomCenter. The horizontal routine treats
            ' every value but TopCenter as bottom, and the vertical routines treat every value but
            ' MiddleLeft as right.
            Select Case value
                Case System.Drawing.ContentAlignment.TopCenter, System.Drawing.ContentAlignment.BottomCenter
                Case System.Drawing.ContentAlignment.MiddleLeft, System.Drawing.ContentAlignment.MiddleRight
                Case Else
                    value = System.Drawing.ContentAlignment.BottomCenter
            End Select
            If Me.malign <> value Then
                Me.malign = value
                ScaleUpdate()
            End If

        End Set
    End Property


    <DefaultValue(GetType(System.Drawing.ContentAlignment), "MiddleCenter")> _
    <Category("acs拡張")> <Description("目盛り数字の配置")> _
       Public Property ScaleTextAlignment() As System.Drawing.ContentAlignment
        Get
            Return mtextalign
        End Get
        Set(ByVal value As System.Drawing.ContentAlignment)
            ' Only these five alignments are kept; any other value is coerced to MiddleCenter
            ' before the comparison.
            Select Case value
                Case System.Drawing.ContentAlignment.MiddleCenter, System.Drawing.ContentAlignment.MiddleLeft, System.Drawing.ContentAlignment.MiddleRight
                    'ok
                Case System.Drawing.ContentAlignment.TopCenter, System.Drawing.ContentAlignment.BottomCenter
                    'ok
                Case Else
                    value = System.Drawing.ContentAlignment.MiddleCenter
            End Select
            If mtextalign <> value Then
                mtextalign = value
                ScaleUpdate()
            End If
        End Set
    End Property


    <DefaultValue(GetType(System.Drawing.Point), "0,0")> _
    <Category("acs拡張")> <Description("目盛りの文字のオフセット")> _
       Public Property ScaleTextOffset() As System.Drawing.Point
        Get
            Return mtextoffset
        End Get
        Set(ByVal value As System.Drawing.Point)
            If mtextoffset <> value Then
                mtextoffset = value
                ScaleUpdate()
            End If
        End Set
    End Property

    <DefaultValue(GetType(Integer), "0")> _
    <Category("acs拡張")> <Description("縦方向目盛りの文字を回転")> _
   Public Property ScaleTextAngle() As Integer
        Get
            Return mtextangle
        End Get
        Set(ByVal value As Integer)
            ' Only 0, 90 and 270 are accepted; other values are ignored without any change. A
            ' non-zero angle matters only for the vertical style, where it selects the rotated
            ' routine.
            Select Case value
                Case 0, 90, 270
                    If Me.mtextangle <> value Then
                        Me.mtextangle = value
                        ScaleUpdate()
                    End If
            End Select
        End Set
    End Property

    Public Overrides Property ForeColor() As Color
        Get
            ' Kept in mtextcolor, which colors the label brush in every drawing routine.
            Return mtextcolor
        End Get
        Set(ByVal value As Color)
            If mtextcolor <> value Then
                mtextcolor = value
                ScaleUpdate()
            End If
        End Set
    End Property

    Public Overrides Property BackColor() As Color
        Get
            ' Kept in mbackcolor, which clears the bitmap before each redraw.
            Return mbackcolor
        End Get
        Set(ByVal value As Color)
            If mbackcolor <> value Then
                mbackcolor = value
                ScaleUpdate()
            End If
        End Set
    End Property

    Public Property ScaleSizeMode() As PictureBoxSizeMode
        Get
            ' Passed straight through to the picture box. ScaleUpdate draws only in Normal mode,
            ' so any other mode leaves the current image untouched and stops further redraws.
            Return picScale.SizeMode
        End Get
        Set(ByVal value As PictureBoxSizeMode)
            picScale.SizeMode = value
        End Set
    End Property

    Public Sub ScaleSizeChanged()
        ' Public entry point that lets the host force a redraw, for example after resizing.
        ScaleUpdate()
    End Sub

    Public Sub ScaleUpdate()
        'ピクチャボックスのクライアント域を得る。
        Dim csize As Size
        csize = picScale.ClientSize
        ' Nothing is drawn while the control is hidden or has an empty client area; changes made
        ' then appear only at the next ScaleUpdate call.
        If Me.Visible = False OrElse (csize.Width <= 0 OrElse csize.Height <= 0) Then
            Exit Sub
        End If

        'イメージを初期化
        If picScale.SizeMode <> PictureBoxSizeMode.Normal Then
            Exit Sub
        End If

        Dim a As Integer
        Dim b As Integer
        a = csize.Width
        b = csize.Height

        ' a and b hold the size of the bitmap to create. They are zeroed when the existing bitmap
        ' already matches, so it is reused; a bitmap of a different size is disposed first.
        If pic_img Is Nothing Then
        ElseIf (csize.Width <> pic_img.Width OrElse csize.Height <> pic_img.Height) Then
            pic_img.Dispose()
            pic_img = Nothing
        Else
            a = 0
            b = 0
        End If

        If a > 0 Then
            pic_img = New System.Drawing.Bitmap(a, b)
            picScale.Image = pic_img
        End If

        ' Example: with width 200, no margins, factor 0 and length 80, pic_length is 200 and
        ' pic_scale is 199 / 80 = 2.4875, so unit 10 sits at pixel CInt(24.875) = 25. With factor
        ' 2 instead, the length becomes 199 / 2 = 99.5 and pic_scale comes back as 2.
        Select Case Me.mstyle
            Case enScaleStyle.Horizontal
                Me.pic_length = csize.Width - (mmargin1 + mmargin2)
                If mscale > 0 Then mlength = (pic_length - 1) / mscale
                ' A length of 10 or less returns without drawing, which leaves the previous image
                ' or a blank new bitmap.
                If mlength > 10 Then
                    Me.pic_scale = (pic_length - 1) / mlength
                    '目盛りを描く。
                    draw_scale_h()
                Else
                    Exit Sub
                End If
            Case enScaleStyle.Vertical
                Me.pic_length = csize.Height - (mmargin1 + mmargin2)
                If mscale > 0 Then mlength = (pic_length - 1) / mscale
                If mlength > 10 Then
                    Me.pic_scale = (pic_length - 1) / mlength
                    ' An angle of 0 draws upright labels; 90 or 270 draws rotated ones.
                    If Me.mtextangle = 0 Then
                        '目盛りを描く。
                        draw_scale_v()
                    Else
                        draw_scale_vrotate()
                    End If
                Else
                    Exit Sub
                End If
            Case Else
                Exit Sub
        End Select

    End Sub

    Private Sub ctlHVscale_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Redraws the scale at the new size.
        ScaleUpdate()
    End Sub

    ''' <summary>
    ''' Draws ticks as vertical lines across the width. H4 is the edge the ticks start from; H3, H5
    ''' and H6 are the free ends of the long, middle and short ticks; H7 is the label's top y.
    ''' </summary>
    Private Sub draw_scale_h()
        Dim md_stp As Single
        md_stp = Me.mstep
        Dim allnum As Boolean
        allnum = True

        Dim g As Graphics

        g = Graphics.FromImage(pic_img)

        Dim H1 As Integer, H2 As Integer, H3 As Integer

        ' A pen of width 0 draws one-pixel lines.
        Dim myPen As New Pen(Me.mlinecolor, 0)
        Dim brush As New System.Drawing.SolidBrush(mtextcolor)

        g.Clear(mbackcolor)
        g.PageUnit = GraphicsUnit.Pixel
        g.ResetTransform()

        Dim csize As Integer
        ' Here csize is the client height, which is the band that the ticks and labels share.
        csize = Me.picScale.ClientSize.Height
        If csize > 0 Then
            ''目盛りの高さを計算するため、'0'のサイズを得る。
            Dim z As SizeF
            z = g.MeasureString("0", Me.Font)
            Dim h As Integer
            ' Side and top or bottom labels overlap the tick band, and numbers are dropped when
            ' the height minus 3 is below the text height. Centered labels take their own strip of
            ' text height, leaving h for the ticks, and numbers are dropped if fewer than 8 pixels
            ' remain.
            Select Case Me.mtextalign
                Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleRight, ContentAlignment.TopCenter, ContentAlignment.BottomCenter
                    If csize - 3 < z.Height Then
                        allnum = False
                        h = csize
                    Else
                        h = csize - 2
                    End If
                    H1 = h \ 2
                    H2 = h \ 3
                Case ContentAlignment.MiddleCenter

                    ' Example: a height of 30 with text height 13 gives h = 17, so the long tick
                    ' is 17, the middle one 11 and the short one 8 pixels. With BottomCenter the
                    ' ticks rise from y 30 and the labels sit at the top.
                    h = csize - z.Height
                    If h < 8 Then
                        allnum = False
                        h = csize
                        H1 = h \ 2
                        H2 = h \ 3
                    Else
                        H1 = h * 2 \ 3
                        H2 = h \ 2
                    End If


            End Select

            ' When units are closer than 1.5 pixels apart, labels are dropped and the step is
            ' forced to 5. The loop then visits only multiples of 5, so only middle and long ticks
            ' are drawn.
            If pic_scale < 1.5 Then
                allnum = False
                md_stp = 5
            End If

            Dim H4 As Integer, H5 As Integer, H6 As Integer
            Dim H7 As Integer
            ' TopCenter hangs the ticks from the top edge and puts the labels at the bottom; every
            ' other value anchors the ticks at the bottom and puts the labels at the top.
            Select Case malign

                Case ContentAlignment.TopCenter
                    H4 = 0
                    H3 = h
                    H5 = H4 + H1
                    H6 = H4 + H2
                    H7 = CInt(csize - z.Height) + mtextoffset.Y
                Case Else   'ContentAlignment.BottomCenter:　'ContentAlignment.MiddleLeft, 'ContentAlignment.MiddleRight
                    H4 = csize
                    H3 = H4 - h
                    H5 = H4 - H1
                    H6 = H4 - H2
                    H7 = mtextoffset.Y
            End Select


            Dim stepX As Integer
            Dim left_x As Single
            ' left_x is the last unit drawn. With no factor it is mlength. With a factor, a scroll
            ' of -20 at factor 2 raises it by 10 units, so the far end stays filled as the scale
            ' shifts toward the head.
            left_x = If(mscale = 0, mlength, -mscroll / mscale + mlength)
            Dim i As Decimal
            For i = 0D To CDec(left_x) Step CDec(md_stp)
                ' Pixel position of unit i, shifted by the scroll and the head margin.
                stepX = CInt(i * pic_scale) + mscroll + mmargin1
                ' Ticks between -10 and 0 are still drawn, so a label centered just past the head
                ' edge can show in part.
                If stepX >= -10 Then 'マイナス側は'-10で強制的に切る。
                    Dim tmp_H As Integer
                    tmp_H = H6
                    ' Multiples of 10 get full-length ticks, multiples of 5 get mid-length ticks,
                    ' and the rest get short ticks. The counter is Decimal, so fractional steps
                    ' still land on these multiples.
                    If (i Mod 5) = 0 Then
                        If (i Mod 10) = 0 Then
                            tmp_H = H3
                        Else
                            tmp_H = H5
                        End If
                    End If
                    g.DrawLine(myPen, stepX, H4, stepX, tmp_H)
                    If allnum AndAlso (i Mod 10) = 0 Then
                        '目盛りの文字列
                        Dim numstr As String
                        ' Converting to Single drops the trailing scale that Decimal keeps after
                        ' fractional steps. With a step of 0.5, the 20th step prints as "10"
                        ' rather than "10.0".
                        numstr = CSng(i).ToString()
                        Dim n_x As SizeF
                        n_x = g.MeasureString(numstr, Me.Font)
                        Dim txt_x As Integer
                        txt_x = stepX
                        ' MiddleCenter centers the text on the tick, MiddleLeft ends it at the
                        ' tick, and the other alignments start it at the tick.
                        Select Case mtextalign
                            Case ContentAlignment.MiddleCenter
                                txt_x = stepX - CInt(n_x.Width / 2)
                            Case ContentAlignment.MiddleLeft
                                txt_x = stepX - CInt(n_x.Width)
                            Case ContentAlignment.MiddleRight
                        End Select
                        g.DrawString(numstr, Me.Font, brush, txt_x, H7)

                    End If

                End If
            Next i


        End If
        ' Invalidate makes the picture box repaint from the bitmap that was just drawn.
        myPen.Dispose()
        brush.Dispose()
        g.Dispose()
        picScale.Invalidate()
    End Sub

    ''' <summary>
    ''' Follows the same steps as draw_scale_h, but the ticks are horizontal lines at y = stepX, the
    ''' band is the client width, and H7 is the label's left x.
    ''' </summary>
    Private Sub draw_scale_v()
        Dim md_stp As Single
        md_stp = Me.mstep
        Dim allnum As Boolean
        allnum = True
        Dim g As Graphics
        g = Graphics.FromImage(pic_img)
        Dim H1 As Integer, H2 As Integer, H3 As Integer

        Dim myPen As New Pen(Me.mlinecolor, 0)
        Dim brush As New System.Drawing.SolidBrush(mtextcolor)

        g.Clear(mbackcolor)
        g.PageUnit = GraphicsUnit.Pixel
        g.ResetTransform()
        Dim hsize As Integer
        Dim z As SizeF
        hsize = Me.picScale.ClientSize.Width

        If hsize > 0 Then
            ''目盛りの幅を計算するため、'0'のサイズを得る。
            z = g.MeasureString(CInt(mlength).ToString(), Me.Font)
            Dim h As Integer
            Select Case Me.mtextalign
                Case ContentAlignment.TopCenter, ContentAlignment.BottomCenter, ContentAlignment.MiddleLeft, ContentAlignment.MiddleRight
                    ' Numbers are dropped when the width minus 4 is less than that text width.
                    If hsize - 4 < z.Width Then
                        allnum = False
                        h = hsize
                    Else
                        h = hsize - 2
                    End If
                    H1 = h \ 2
                    H2 = h \ 3
                Case ContentAlignment.MiddleCenter
                    h = hsize - z.Width
                    If h < 8 Then
                        allnum = False
                        h = hsize
                        H1 = h \ 2
                        H2 = h \ 3
                    Else
                        H1 = h * 2 \ 3
                        H2 = h \ 2
                    End If
            End Select


            If pic_scale < 1.5 Then
                allnum = False
                md_stp = 5
            End If

            Dim H4 As Integer, H5 As Integer, H6 As Integer
            Dim H7 As Integer
            ' MiddleLeft anchors the ticks at the left edge with the labels beyond the long tick's
            ' end; any other value anchors them at the right edge with the labels starting at the
            ' X offset.
            Select Case Me.malign

                Case ContentAlignment.MiddleLeft
                    H4 = 0
                    H3 = h
                    H5 = H4 + H1
                    H6 = H4 + H2
                    H7 = H3 + mtextoffset.X
                Case Else   'ContentAlignment.MiddleRight
                    H4 = hsize
                    H3 = H4 - h
                    H5 = H4 - H1
                    H6 = H4 - H2
                    H7 = mtextoffset.X
            End Select


            Dim stepX As Integer
            Dim left_x As Single
            left_x = If(mscale = 0, mlength, -mscroll / mscale + mlength)
            Dim i As Decimal
            For i = 0D To CDec(left_x) Step CDec(md_stp)
                stepX = CInt(i * pic_scale) + mscroll + mmargin1
                If stepX >= -10 Then 'マイナス側は'-10で強制的に切る。
                    Dim tmp_H As Integer
                    tmp_H = H6
                    If (i Mod 5) = 0 Then
                        If (i Mod 10) = 0 Then
                            tmp_H = H3
                        Else
                            tmp_H = H5
                        End If
                    End If
                    g.DrawLine(myPen, H4, stepX, tmp_H, stepX)
                    If allnum AndAlso (i Mod 10) = 0 Then
                        '目盛りの文字列
                        Dim numstr As String
                        numstr = CSng(i).ToString()
                        Dim n_x As SizeF
                        n_x = g.MeasureString(numstr, Me.Font)
                        Dim txt_x As Integer
                        txt_x = stepX
                        Select Case mtextalign
                            Case ContentAlignment.MiddleCenter
                                ' Centers the label vertically on the tick. With right-anchored
                                ' ticks, H7 moves so that the label's right edge meets the long
                                ' tick's free end at hsize - h.
                                txt_x = stepX - CInt(n_x.Height / 2) + 1
                                If malign = ContentAlignment.MiddleRight Then
                                    H7 = CInt(hsize - h - n_x.Width) + 1
                                End If
                            ' TopCenter puts the label's bottom at the tick, and BottomCenter
                            ' starts it at the tick. With left-anchored ticks, both right-justify
                            ' the label against the control's right edge.
                            Case ContentAlignment.TopCenter
                                txt_x = stepX - CInt(n_x.Height)
                                If malign = ContentAlignment.MiddleLeft Then
                                    H7 = CInt(hsize - n_x.Width) + 1
                                End If
                            Case ContentAlignment.BottomCenter
                                If malign = ContentAlignment.MiddleLeft Then
                                    H7 = CInt(hsize - n_x.Width) + 1
                                End If

                        End Select
                        g.DrawString(numstr, Me.Font, brush, H7, txt_x)

                    End If
                End If
            Next i


        End If
        myPen.Dispose()
        brush.Dispose()
        g.Dispose()
        picScale.Invalidate()
    End Sub

    ''' <summary>
    ''' Draws a vertical scale whose labels are turned by mtextangle. Each label is drawn at the
    ''' origin after translating to (H7, txt_x) and rotating, so the text height runs across the
    ''' width and the text width runs along the scale.
    ''' </summary>
    Private Sub draw_scale_vrotate()
        Dim md_stp As Single
        md_stp = Me.mstep
        Dim allnum As Boolean
        allnum = True
        Dim g As Graphics
        g = Graphics.FromImage(pic_img)
        Dim H1 As Integer, H2 As Integer, H3 As Integer

        Dim myPen As New Pen(Me.mlinecolor, 0)
        Dim brush As New System.Drawing.SolidBrush(mtextcolor)

        g.Clear(mbackcolor)
        g.PageUnit = GraphicsUnit.Pixel
        g.ResetTransform()
        Dim hsize As Integer
        hsize = Me.picScale.ClientSize.Width

        If hsize > 0 Then
            ''目盛りの幅を計算するため、'0'のサイズを得る。
            Dim z As SizeF
            z = g.MeasureString(CInt(mlength).ToString(), Me.Font)
            Dim h As Integer
            Select Case Me.mtextalign
                Case ContentAlignment.TopCenter, ContentAlignment.BottomCenter, ContentAlignment.MiddleLeft, ContentAlignment.MiddleRight
                    ' Because the labels are turned, the fit test compares the width with the text
                    ' height rather than the text width.
                    If hsize - 3 < z.Height Then
                        allnum = False
                        h = hsize
                    Else
                        h = hsize - 2
                    End If
                    H1 = h \ 2
                    H2 = h \ 3
                Case ContentAlignment.MiddleCenter
                    h = hsize - z.Height
                    If h < 8 Then
                        allnum = False
                        h = hsize
                        H1 = h \ 2
                        H2 = h \ 3
                    Else
                        H1 = h * 2 \ 3
                        H2 = h \ 2
                    End If
            End Select


            If pic_scale < 1.5 Then
                allnum = False
                md_stp = 5
            End If

            Dim H4 As Integer, H5 As Integer, H6 As Integer
            Dim H7 As Integer
            Select Case Me.malign

                Case ContentAlignment.MiddleLeft
                    H4 = 0
                    H3 = h
                    H5 = H4 + H1
                    H6 = H4 + H2
                    ' At 90 degrees the rotated text extends to the left of its origin, so an
                    ' origin at hsize puts it flush with the right edge; at 270 it extends to the
                    ' right, so the origin moves in by the text height. The right-anchored case
                    ' mirrors this.
                    H7 = If(Me.mtextangle = 90, hsize, CInt(hsize - z.Height)) + mtextoffset.X
                Case Else   'ContentAlignment.MiddleRight
                    H4 = hsize
                    H3 = H4 - h
                    H5 = H4 - H1
                    H6 = H4 - H2
                    H7 = If(Me.mtextangle = 90, CInt(z.Height), 0) + mtextoffset.X
            End Select


            Dim stepX As Integer
            Dim left_x As Single
            left_x = If(mscale = 0, mlength, -mscroll / mscale + mlength)
            Dim i As Decimal
            For i = 0D To CDec(left_x) Step CDec(md_stp)
                stepX = CInt(i * pic_scale) + mscroll + mmargin1
                If stepX >= -10 Then 'マイナス側は'-10で強制的に切る。
                    Dim tmp_H As Integer
                    tmp_H = H6
                    If (i Mod 5) = 0 Then
                        If (i Mod 10) = 0 Then
                            tmp_H = H3
                        Else
                            tmp_H = H5
                        End If
                    End If
                    g.DrawLine(myPen, H4, stepX, tmp_H, stepX)
                    If allnum AndAlso (i Mod 10) = 0 Then
                        '目盛りの文字列
                        Dim numstr As String
                        numstr = CSng(i).ToString()
                        Dim n_x As SizeF
                        n_x = g.MeasureString(numstr, Me.Font)
                        Dim txt_x As Integer
                        txt_x = stepX
                        ' At 90 degrees the text runs downward from its origin, at 270 upward.
                        ' MiddleCenter centers it on the tick either way, TopCenter places it
                        ' above the tick and BottomCenter below it.
                        Select Case mtextalign
                            Case ContentAlignment.MiddleCenter
                                If Me.mtextangle = 90 Then
                                    txt_x = stepX - CInt(n_x.Width / 2) + 1
                                Else
                                    txt_x = stepX + CInt(n_x.Width / 2) + 1
                                End If
                            Case ContentAlignment.TopCenter
                                If Me.mtextangle = 90 Then
                                    txt_x = stepX - CInt(n_x.Width) + 1
                                End If
                            Case ContentAlignment.BottomCenter
                                If Me.mtextangle = 270 Then
                                    txt_x = stepX + CInt(n_x.Width)
                                End If
                        End Select
                        ' TranslateTransform and RotateTransform compose with the current matrix,
                        ' so ResetTransform after each label is needed for the next label and for
                        ' DrawLine to use plain pixels.
                        g.TranslateTransform(H7, txt_x)
                        g.RotateTransform(mtextangle)
                        g.DrawString(numstr, Me.Font, brush, 0, 0)
                        g.ResetTransform()
                    End If
                End If
            Next i

        End If
        myPen.Dispose()
        brush.Dispose()
        g.Dispose()
        picScale.Invalidate()
    End Sub

    Private Sub picHScale_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picScale.Click
        ' Raises the control's own Click, so handlers attached to the control receive clicks made
        ' on the picture box.
        Me.OnClick(e)
    End Sub

    Private Sub picHScale_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles picScale.DoubleClick
        ' Forwards double clicks the same way through OnDoubleClick.
        Me.OnDoubleClick(e)
    End Sub

    Private Sub picHScale_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picScale.Paint

    End Sub
End Class
End Namespace
