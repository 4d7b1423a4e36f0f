' Draws two kinds of layout field, plain shapes and grids of images, and holds the grid-image
' settings they read. Shape drawing moves the Graphics to the field's scaled location and angle,
' then draws an optional widened outline in OutlineColor first and the body stroke or fill on top
' of it. DrawShapeBitmap reuses the body routine to render into a bitmap of its own. Grid-image
' drawing loads the image list on first use, lays one image per key out in cells, line by line,
' into an off-screen bitmap, optionally fills a second recoloured overlay layer, and merges the
' layers before drawing to the target. Changing the list's file name or registered name drops the
' loaded list, so the next draw loads it again.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Xml.Serialization

Namespace Luna
Partial Public Class clsLayoutField
    Implements IDisposable

    ''------------------------------------------------------------
    ' フィールド図形 保存項目 （分解）
    ''------------------------------------------------------------

    ''-----------------------------------------------------------
    'グリッド印字
    ''-----------------------------------------------------------

    ''' <summary>図形フィールド描画</summary>
    Private Function field_draw_shape(ByVal g As Graphics) As Boolean
        Dim pt As Point
        Dim state As Drawing2D.GraphicsState
        Dim org As PointF
        Dim ret As Boolean = True

        ' The saved state is restored at the end, so the translate and rotate below affect only
        ' this field.
        state = g.Save()
        pt = New Point(0, 0)
        org = New PointF(0, 0)
        calculate_rotate(pt, mscaled_size, org, enDrawOrgin.orgLeftTop)
        g.TranslateTransform(mscaled_location.X, mscaled_location.Y)
        g.RotateTransform(mangle)

        ' With OutlineBold > 0, mode Body draws only the body, mode Outline only the outline, and
        ' any other mode draws both, outline first so the body covers its inner part. With
        ' OutlineBold = 0 only the body is drawn.
        If OutlineBold > 0 AndAlso MyFace.OutlineMode <> clsLabel.clsLabelFace.enOutlineMode.Body Then
            field_draw_shape_outline_sub(g)
        End If
        If OutlineBold = 0 OrElse MyFace.OutlineMode <> clsLabel.clsLabelFace.enOutlineMode.Outline Then
            ret = field_draw_shape_sub(g)
        End If

        ' Drops any cached bitmap of the field, so a later buffered draw cannot show an outdated
        ' image.
        mbitmap_buffer = Nothing
        g.Restore(state)
        ' The result reflects only the body draw, or True when the body was skipped; the outline's
        ' result is not used.
        Return ret
    End Function

    ''' <summary>図形フィールド本体の描画</summary>
    Private Function field_draw_shape_sub(ByVal g As Graphics) As Boolean
        Dim ret As Boolean = True

        ' The stroke width is the line thickness times the horizontal draw scale, so a thickness
        ' of 0.5 at scale 8 gives a 4-pixel pen.
        Using pen As New Pen(RawForeColor(), mline_bold * mdraw_scale.X)
            Using brush As New SolidBrush(RawColor(mfill_color))
                Dim rect As Rectangle
                Dim pattern() As Single
                Dim i As Integer
                Dim pt As Point

                rect = New Rectangle(New Point(0, 0), mscaled_size)
                ' For a Miter join the pen is inset, so a box's stroke stays inside the field
                ' rectangle and keeps the pen's default join. Other joins keep a centred pen, with
                ' the miter limit held at 1.
                If mline_join = Drawing2D.LineJoin.Miter Then
                    pen.Alignment = Drawing2D.PenAlignment.Inset
                Else
                    pen.LineJoin = mline_join
                    pen.MiterLimit = 1
                End If
                pen.DashStyle = mline_style
                If mline_style = Drawing2D.DashStyle.Custom Then
                    ' The stored pattern is copied element by element into a fresh Single array
                    ' before it is given to the pen as its DashPattern.
                    ReDim pattern(mline_pattern.Length - 1)
                    For i = 0 To mline_pattern.Length - 1
                        pattern(i) = mline_pattern(i)
                    Next
                    pen.DashPattern = pattern
                End If

                Select Case mshape_type
                    ' A line runs diagonally across the field from its top-left to its
                    ' bottom-right corner. A 100x20 field draws from (0,0) to (100,20), and
                    ' rotation gives other directions.
                    Case enFieldShapeType.Line
                        pen.StartCap = mline_startcap
                        pen.EndCap = mline_endcap
                        pt = New Point(rect.Right, rect.Bottom)
                        g.DrawLine(pen, rect.Location, pt)
                    Case enFieldShapeType.Box
                        g.DrawRectangle(pen, rect)
                    Case enFieldShapeType.Fill
                        g.FillRectangle(brush, rect)
                    ' The fill comes first so that the border stroke is painted over its edge.
                    Case enFieldShapeType.BoxFill
                        g.FillRectangle(brush, rect)
                        g.DrawRectangle(pen, rect)
                    Case enFieldShapeType.Circle
                        g.DrawEllipse(pen, rect)
                    Case enFieldShapeType.CircleFill
                        g.FillEllipse(brush, rect)
                        g.DrawEllipse(pen, rect)
                    Case Else
                        ' Any other shape type draws nothing and reports False.
                        ret = False
                End Select
            End Using
        End Using

        Return ret
    End Function

    ''' <summary>図形フィールド袋文字（アウトライン）の描画</summary>
    Private Function field_draw_shape_outline_sub(ByVal g As Graphics) As Boolean
        Dim outline_width As Integer
        Dim outline_bold As Integer
        Dim ret As Boolean = True

        ' outline_width covers the body stroke plus OutlineBold on each side. With line thickness
        ' 0.3 and OutlineBold 0.2 the pen is 0.7 wide before pixel conversion, so 0.2 shows
        ' outside the body on each side.
        outline_bold = CInt(ScaleXtoPixel(OutlineBold))
        outline_width = CInt(ScaleXtoPixel(mline_bold + OutlineBold * 2))

        Using pen As New Pen(OutlineColor, outline_width)
            Using brush As New SolidBrush(OutlineColor)
                Dim rect As Rectangle
                Dim pt As Point
                Dim inset As Integer

                rect = New Rectangle(New Point(0, 0), mscaled_size)
                ' Round joins give the outline rounded corners whatever join the body uses.
                pen.LineJoin = Drawing2D.LineJoin.Round
                pen.MiterLimit = 1

                Select Case mshape_type
                    Case enFieldShapeType.Line
                        ' Flat caps are replaced by round ones, so the outline also wraps around
                        ' the ends of the line instead of stopping flush with them.
                        pen.StartCap = CType(IIf(mline_startcap <> Drawing2D.LineCap.Flat, mline_startcap, Drawing2D.LineCap.Round), Drawing2D.LineCap)
                        pen.EndCap = CType(IIf(mline_endcap <> Drawing2D.LineCap.Flat, mline_endcap, Drawing2D.LineCap.Round), Drawing2D.LineCap)
                        pt = New Point(rect.Right, rect.Bottom)
                        g.DrawLine(pen, rect.Location, pt)
                    Case enFieldShapeType.Box
                        ' The body of a Miter box is drawn with an inset pen, which puts its
                        ' stroke centre half a line width inside the rectangle. Shrinking the
                        ' rectangle by that amount centres the outline on the same path.
                        If mline_join = Drawing2D.LineJoin.Miter Then
                            inset = CInt(ScaleXtoPixel(mline_bold / 2))
                            rect.Inflate(-inset, -inset)
                        End If
                        pen.Alignment = Drawing2D.PenAlignment.Center
                        g.DrawRectangle(pen, rect)
                    ' Fill and BoxFill both get a filled rectangle plus a stroke, so the outline
                    ' sticks out beyond the filled area even when the body has no border.
                    Case enFieldShapeType.Fill, enFieldShapeType.BoxFill
                        g.FillRectangle(brush, rect)
                        g.DrawRectangle(pen, rect)
                    Case enFieldShapeType.Circle
                        g.DrawEllipse(pen, rect)
                    Case enFieldShapeType.CircleFill
                        g.FillEllipse(brush, rect)
                        g.DrawEllipse(pen, rect)
                    ' Unknown shape types draw no outline and report False.
                    Case Else
                        ret = False
                End Select
            End Using
        End Using

        Return ret
    End Function

    ''' <summary>図形フィールドをビットマップに描画して返す</summary>
    Public Function DrawShapeBitmap() As Bitmap
        Dim pen_width As Integer
        Dim bmp As Bitmap
        Dim pt As New Point(0, 0)
        Dim org As New PointF(0, 0)

        calculate_rotate(pt, mscaled_size, org, enDrawOrgin.orgLeftTop)
        ' A line thickness of 0 is treated as 1, so the bitmap always has room for at least one
        ' scaled pen unit. At scale 8 that adds 8 pixels to each dimension, keeping strokes on the
        ' far edges from being cut off.
        pen_width = CInt(If(mline_bold = 0, 1.0F, mline_bold) * mdraw_scale.X)
        bmp = New Bitmap(marea_o.Width + pen_width, marea_o.Height + pen_width)
        Using gr As Graphics = Graphics.FromImage(bmp)
            ' Only the body routine is used here, so the returned bitmap never contains the
            ' outline. The caller receives a new Bitmap and is responsible for disposing it.
            gr.Clear(mdraw_backcolor)
            gr.TranslateTransform(pt.X, pt.Y)
            gr.RotateTransform(mangle)
            field_draw_shape_sub(gr)
        End Using

        Return bmp
    End Function

    ''' <summary>組画像定義</summary>
    <Browsable(False)>
    Public Property GridImage() As clsGridImage
        Get
            ' Returns Nothing until an image list has been loaded or assigned. The getter never
            ' loads one.
            If mgrid_image_list IsNot Nothing Then
                Return mgrid_image_list.GridImage
            End If
            Return Nothing
        End Get
        Set(ByVal value As clsGridImage)
            ' Assigning a definition creates an empty image list first when none exists yet.
            If mgrid_image_list Is Nothing Then
                mgrid_image_list = New clsImageList()
            End If
            mgrid_image_list.GridImage = value
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("画像リストファイル名")>
    <Description("画像リストのファイル名フルパス")>
    <PropertyFieldType(enFieldType.GridImage)>
    <PropertyFileExtention(clsFileName.enFileType.GridOrGroupImage)>
    <Editor(GetType(clsFileNameEditorExt), GetType(UITypeEditor))>
    <XmlIgnore()>
    Public Property GridImageFullName() As String
        Get
            Return mgrid_fullname
        End Get
        Set(ByVal value As String)
            ' Dropping the loaded list makes the next grid draw load it again from the new file
            ' name.
            mgrid_fullname = value
            If mgrid_image_list IsNot Nothing Then
                mgrid_image_list = Nothing
            End If
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("画像リスト名")>
    <Description("画像リストの登録名称")>
    <PropertyFieldType(enFieldType.GridImage)>
    <PropertyFileExtention(clsFileName.enFileType.GridOrGroupImage)>
    <TypeConverter(GetType(cls_grid_imagelist_converter))>
    Public Property GridImageName() As String
        Get
            Return mgrid_name
        End Get
        Set(ByVal value As String)
            ' Setting the registered name also clears the full path, so the next load is driven by
            ' the name rather than by a previously chosen file.
            mgrid_name = value
            mgrid_fullname = ""
            If mgrid_image_list IsNot Nothing Then
                mgrid_image_list = Nothing
            End If
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("グループ名")>
    <Description("画像リストのグループ名")>
    <PropertyFieldType(enFieldType.GridImage)>
    <TypeConverter(GetType(cls_grid_grouplist_converter))>
    Public Property GridGroupName() As String
        Get
            Return mgrid_group
        End Get
        Set(ByVal value As String)
            mgrid_group = value
        End Set
    End Property

    <Category("種別 組画像")>
    <Browsable(False)>
    Public Property GridImageFullNameSave() As String
        Get
            ' Hidden counterpart of GridImageFullName that is saved, which the other is not. Its
            ' setter keeps any loaded list.
            Return mgrid_fullname
        End Get
        Set(ByVal value As String)
            mgrid_fullname = value
        End Set
    End Property

    ''' <summary>画像リスト定義ファイルのディレクトリ</summary>
    Public Function GridImageDirectory() As String
        Return clsFileName.GetDirectoryName(mgrid_fullname, "")
    End Function

    <Category("種別 組画像")>
    <PropertyDisplayName("横サイズ(mm)")>
    <Description("画像1件の横方向サイズ")>
    <PropertyFieldType(enFieldType.GridImage)>
    <XmlIgnore()>
    Public Property GridItemWidth() As Single
        Get
            ' Width and height are edited separately here but saved together through GridItemSize.
            Return mgrid_isize.Width
        End Get
        Set(ByVal value As Single)
            mgrid_isize.Width = value
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("縦サイズ(mm)")>
    <Description("画像1件の縦方向サイズ")>
    <PropertyFieldType(enFieldType.GridImage)>
    <XmlIgnore()>
    Public Property GridItemHeight() As Single
        Get
            Return mgrid_isize.Height
        End Get
        Set(ByVal value As Single)
            mgrid_isize.Height = value
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("サイズ(mm)")>
    <Description("1桁のサイズ（保存用）")>
    <PropertyFieldType(enFieldType.GridImage)>
    <Browsable(False)>
    Public Property GridItemSize() As SizeF
        Get
            Return mgrid_isize
        End Get
        Set(ByVal value As SizeF)
            mgrid_isize = value
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("横間隔(mm)")>
    <Description("画像の横方向間隔")>
    <PropertyFieldType(enFieldType.GridImage)>
    <XmlIgnore()>
    Public Property GridGapX() As Single
        Get
            ' The X and Y gaps are edited here and saved together through GridGap. When equal
            ' spacing is active they are added on top of the spacing computed during drawing.
            Return mgrid_gap.X
        End Get
        Set(ByVal value As Single)
            mgrid_gap.X = value
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("縦間隔(mm)")>
    <Description("画像の縦方向間隔")>
    <PropertyFieldType(enFieldType.GridImage)>
    <XmlIgnore()>
    Public Property GridGapY() As Single
        Get
            Return mgrid_gap.Y
        End Get
        Set(ByVal value As Single)
            mgrid_gap.Y = value
        End Set
    End Property

    <Category("種別 組画像")>
    <Description("画像の間隔保存用")>
    <Browsable(False)>
    Public Property GridGap() As PointF
        Get
            Return mgrid_gap
        End Get
        Set(ByVal value As PointF)
            mgrid_gap = value
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("横均等配置")>
    <Description("幅の設定に合わせて横方向に均等配置します")>
    <PropertyFieldType(enFieldType.GridImage)>
    <PropertyBooleanText(New String() {"する", "しない"})>
    <TypeConverter(GetType(clsBooleanTextConverter))>
    Public Property GridAlignmentEqu() As Boolean
        Get
            Return mgrid_equ
        End Get
        Set(ByVal value As Boolean)
            mgrid_equ = value
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("自動縮小")>
    <Description("幅に収まるよう画像を縮小")>
    <PropertyFieldType(enFieldType.GridImage)>
    <PropertyBooleanText(New String() {"する", "しない"})>
    <TypeConverter(GetType(clsBooleanTextConverter))>
    Public Property GridShrink() As Boolean
        Get
            Return mgrid_shrink
        End Get
        Set(ByVal value As Boolean)
            mgrid_shrink = value
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("重ね表示")>
    <PropertyFieldType(enFieldType.GridImage)>
    <Browsable(False)>
    Public Property GridOverlay() As Boolean
        Get
            ' Boolean view of GridOverlayStyle: True for any style other than No.
            Return mgrid_overlay <> enGridOverlay.No
        End Get
        Set(ByVal value As Boolean)
            ' The setter takes effect only while the style is No. True then stores the
            ' enGridOverlay value 1 and False leaves No, so a style already chosen is never
            ' overwritten.
            If mgrid_overlay = enGridOverlay.No Then
                mgrid_overlay = CType(If(value, 1, 0), enGridOverlay)
            End If
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("重ね表示")>
    <Description("画像の項目を重ねて表示する")>
    <PropertyFieldType(enFieldType.GridImage)>
    Public Property GridOverlayStyle() As enGridOverlay
        Get
            Return mgrid_overlay
        End Get
        Set(ByVal value As enGridOverlay)
            mgrid_overlay = value
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("空白除去")>
    <Description("空白キーの項目を表示しません")>
    <PropertyFieldType(enFieldType.GridImage)>
    <PropertyBooleanText(New String() {"する", "しない"})>
    <TypeConverter(GetType(clsBooleanTextConverter))>
    Public Property GridItemSpaceCut() As Boolean
        Get
            Return mgrid_spacecut
        End Get
        Set(ByVal value As Boolean)
            mgrid_spacecut = value
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("未定義除去")>
    <Description("未定義キーの項目を表示しません")>
    <PropertyFieldType(enFieldType.GridImage)>
    <PropertyBooleanText(New String() {"する", "しない"})>
    <TypeConverter(GetType(clsBooleanTextConverter))>
    Public Property GridItemUndefCut() As Boolean
        Get
            Return mgrid_undefcut
        End Get
        Set(ByVal value As Boolean)
            mgrid_undefcut = value
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("横カラム数")>
    <Description("自動改行する個数を指定、0のとき自動改行なし")>
    <PropertyFieldType(enFieldType.GridImage)>
    Public Property GridColumn() As Integer
        Get
            Return mgrid_col
        End Get
        Set(ByVal value As Integer)
            mgrid_col = value
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("改行")>
    <Description("項目キーの改行で表示を改行")>
    <PropertyFieldType(enFieldType.GridImage)>
    <PropertyBooleanText(New String() {"する", "しない"})>
    <TypeConverter(GetType(clsBooleanTextConverter))>
    Public Property GridKeyCrLf() As Boolean
        Get
            Return mgrid_keycrlf
        End Get
        Set(ByVal value As Boolean)
            mgrid_keycrlf = value
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("キー固定桁数")>
    <Description("項目キーの固定桁数")>
    <PropertyFieldType(enFieldType.GridImage)>
    Public Property GridKeyDigit() As Integer
        Get
            Return mgrid_keydigit
        End Get
        Set(ByVal value As Integer)
            mgrid_keydigit = value
        End Set
    End Property

    <Category("種別 組画像")>
    <PropertyDisplayName("項目キー")>
    <Description("画像の項目キー")>
    <PropertyFieldType(enFieldType.GridImage)>
    <Editor(GetType(clsTextEditor), GetType(UITypeEditor))>
    Public Property GridKey() As String
        Get
            Return mgrid_keytext
        End Get
        Set(ByVal value As String)
            mgrid_keytext = value
        End Set
    End Property

    <XmlIgnore()>
    <Browsable(False)>
    Public Property GridKeyValue() As String
        Get
            ' The getter returns the key text encoded by grid_key_encode, and the setter stores
            ' the value after grid_key_filter. This form is neither saved nor shown in the
            ' property grid.
            Return grid_key_encode()
        End Get
        Set(ByVal value As String)
            mgrid_keytext = grid_key_filter(value)
        End Set
    End Property

    <XmlIgnore()>
    <Browsable(False)>
    Public Property GridImageList() As clsImageList
        Get
            Return mgrid_image_list
        End Get
        Set(ByVal value As clsImageList)
            mgrid_image_list = value
        End Set
    End Property

    <XmlIgnore()>
    <Browsable(False)>
    Public Property GridKeyEdit() As List(Of String())
        Get
            Return mgrid_keyedit
        End Get
        Set(ByVal value As List(Of String()))
            mgrid_keyedit = value
        End Set
    End Property

    ''' <summary>個別項目ビットマップキャッシュ</summary>
    <Browsable(False)>
    <XmlIgnore()>
    Default Public Property GridBitmap(ByVal idx As Integer) As Bitmap
        Get
            ' Indexes mgrid_bitmap directly. The grid draw uses indices 0 and 1, one per layer.
            Return mgrid_bitmap(idx)
        End Get
        Set(ByVal value As Bitmap)
            mgrid_bitmap(idx) = value
        End Set
    End Property

    ''' <summary>組画像フィールド描画</summary>
    Private Function field_draw_gridimage(ByVal g As Graphics) As Boolean
        Dim rect_px As Rectangle
        Dim draw_count As Integer
        Dim fore_color As Color
        Dim image_size As SizeF
        Dim layer As Integer
        Dim cell As RectangleF
        Dim ret As Boolean = False

        draw_count = 0
        ' When a buffered bitmap exists and the Field flag is not set in the draw flags, the
        ' buffer is drawn as it is and no image is rebuilt.
        If mbitmap_buffer IsNot Nothing AndAlso (mdraw_flag And enDrawFlag.Field) = 0 Then
            draw_bitmap_buffer(g, SizeF.Empty, PointF.Empty, enDrawOrgin.orgLeftTop, False)
            Return True
        End If

        If mgrid_image_list Is Nothing Then
            ' The image list is fetched through ImageListCache from the full path, the label's
            ' directory and the registered name. If no list is found, nothing is drawn and False
            ' is returned.
            mgrid_image_list = clsImageList.ImageListCache(mgrid_fullname, mparent_label.LabelDirectory(), mgrid_name)
            If mgrid_image_list Is Nothing Then
                Return ret
            End If
        End If

        ' An empty measured size means there is nothing to lay out, and the method returns False.
        image_size = measure_image()
        If image_size.IsEmpty Then
            Return ret
        End If
        ' With equal spacing and a positive field width, the drawing area is widened to the field
        ' width so the spread-out cells fit.
        If mgrid_equ AndAlso mfield_size.Width > 0 AndAlso image_size.Width < mfield_size.Width Then
            image_size.Width = mfield_size.Width
        End If

        Dim row_layer As Integer
        Dim px_size As Size
        Dim i As Integer
        Dim cmap As Imaging.ColorMap
        Dim cmaps() As Imaging.ColorMap
        Dim cmap2 As Imaging.ColorMap
        Dim cmaps2() As Imaging.ColorMap
        Dim fore_color2 As Color
        Dim head As clsPrinterInfo.enPrinterHead
        Dim gap As PointF
        Dim line_keys() As String
        Dim count As Integer
        Dim key As String
        Dim img As Image
        Dim ukey As String
        Dim rect As Rectangle
        Dim px_sizef As SizeF
        Dim bmps() As Bitmap = {Nothing, Nothing}
        Dim grs() As Graphics = {Nothing, Nothing}
        Dim attrs() As Imaging.ImageAttributes = {Nothing, Nothing, Nothing}

        Try
            px_sizef = ScaleSizetoPixel(image_size)
            px_size = px_sizef.ToSize()
            ' A second bitmap is made only for overlay styles; it holds the overlay layer. A
            ' failure here, such as a zero pixel dimension, makes the method return False before
            ' anything else is created.
            bmps(0) = New Bitmap(px_size.Width, px_size.Height)
            If mgrid_overlay <> enGridOverlay.No Then
                bmps(1) = New Bitmap(px_size.Width, px_size.Height)
            End If
        Catch ex As Exception
            Return False
        End Try

        For i = 0 To grs.Length - 1
            If bmps(i) IsNot Nothing Then
                grs(i) = Graphics.FromImage(bmps(i))
                With grs(i)
                    .ResetTransform()
                    ' Each layer starts filled with the raw background colour and copies the
                    ' rendering settings of the target Graphics, so the final result matches a
                    ' direct draw.
                    .Clear(RawBackColor)
                    .SmoothingMode = g.SmoothingMode
                    .CompositingMode = g.CompositingMode
                    .CompositingQuality = g.CompositingQuality
                    .InterpolationMode = g.InterpolationMode
                    .PixelOffsetMode = g.PixelOffsetMode
                End With
            End If
        Next

        fore_color = RawForeColor()
        ' When the raw fore colour differs from ForeColor, images on layer 0 have every pixel of
        ' exactly ForeColor remapped to the raw colour. Other pixels keep their colour.
        If fore_color <> ForeColor Then
            cmap = New Imaging.ColorMap()
            With cmap
                .OldColor = ForeColor
                .NewColor = fore_color
            End With
            cmaps = New Imaging.ColorMap() {cmap}
            attrs(0) = New Imaging.ImageAttributes()
            attrs(0).SetRemapTable(cmaps, Imaging.ColorAdjustType.Bitmap)
        End If

        If mgrid_overlay <> enGridOverlay.No Then
            head = PrintHead
            ' The overlay's print head is shifted from Head1 to Head2 and from Head3 to Head4; any
            ' other head is kept. The second colour is resolved for that head, and layer 1 maps
            ' ForeColor to it.
            Select Case head
                Case clsPrinterInfo.enPrinterHead.Head1
                    head = clsPrinterInfo.enPrinterHead.Head2
                Case clsPrinterInfo.enPrinterHead.Head3
                    head = clsPrinterInfo.enPrinterHead.Head4
            End Select
            attrs(1) = New Imaging.ImageAttributes()
            fore_color2 = RawColor2(ForeColor2, head)
            cmap2 = New Imaging.ColorMap()
            With cmap2
                .OldColor = ForeColor
                .NewColor = fore_color2
            End With
            cmaps2 = New Imaging.ColorMap() {cmap2}
            attrs(1).SetRemapTable(cmaps2, Imaging.ColorAdjustType.Bitmap)
            attrs(2) = New Imaging.ImageAttributes()
            ' This colour key makes the background colour transparent when layer 1 is merged onto
            ' layer 0, so only its images cover layer 0.
            attrs(2).SetColorKey(RawBackColor, RawBackColor)
        End If

        cell = New RectangleF(PointF.Empty, mgrid_csize)
        layer = 0
        row_layer = 0
        For Each line_keys In mgrid_keydisp
            cell.X = 0
            gap = PointF.Empty
            ' With equal spacing, the keys of a line are spread over the field width. Right
            ' overlay halves the count because two keys share one cell. For width 50, cell width
            ' 10 and 4 cells, the gap is (50-40)/3, about 3.33. A single cell is centred at
            ' X=(50-10)/2=20, and a negative gap is clamped to 0.
            If mgrid_equ AndAlso mfield_size.Width > 0 Then
                count = line_keys.Length
                If mgrid_overlay = enGridOverlay.Right Then
                    count \= 2
                End If
                If count > 1 Then
                    gap.X = (mfield_size.Width - mgrid_csize.Width * count) / (count - 1)
                    If gap.X < 0 Then
                        gap.X = 0
                    End If
                ElseIf count = 1 Then
                    cell.X = (mfield_size.Width - mgrid_csize.Width) / 2
                End If
            End If
            ' The configured gaps are added after the computed ones, so they increase the spacing
            ' rather than replacing it.
            gap.X += mgrid_gap.X
            gap.Y += mgrid_gap.Y

            ' Every line starts on row_layer, which stays 0 unless the style is Down.
            layer = row_layer
            For Each key In line_keys
                ' Empty keys draw nothing but still move the position forward, so they leave a
                ' blank cell.
                If key.Length > 0 Then
                    ukey = key.ToUpper()
                    rect_px.X = CInt(ScaleXtoPixel(cell.X))
                    rect_px.Y = CInt(ScaleYtoPixel(cell.Y))
                    rect_px.Width = CInt(ScaleXtoPixel(cell.Width))
                    rect_px.Height = CInt(ScaleYtoPixel(cell.Height))
                    ' Keys are upper-cased before lookup, and the image is requested at the cell's
                    ' pixel size.
                    img = mgrid_image_list.ItemImage(mgrid_group, ukey, rect_px.Size)
                    If img IsNot Nothing Then
                        If attrs(layer) Is Nothing Then
                            grs(layer).DrawImage(img, rect_px)
                        Else
                            ' A temporary Bitmap copy of the image is drawn with the layer's remap
                            ' attributes.
                            Using tmp As Image = New Bitmap(img)
                                grs(layer).DrawImage(tmp, rect_px, 0, 0, tmp.Width, tmp.Height, GraphicsUnit.Pixel, attrs(layer))
                            End Using
                        End If
                        draw_count += 1
                    ElseIf ukey.Trim().Length > 0 AndAlso ukey <> "⊔" Then
                        mparent_label.ErrorListAdd(False, Me, New String() {
                            clsMessage.Text("画像リスト未定義"),
                            mgrid_fullname,
                            String.Format(clsMessage.Text("グループ<{0}>"), mgrid_group),
                            String.Format(clsMessage.Text("キー<{0}>"), ukey)})
                    End If
                End If
                ' In Right overlay keys alternate between layer 0 and layer 1, and X moves on only
                ' after the layer-1 key. Keys A, B, C, D therefore draw A and C on layer 0 and B
                ' and D on layer 1, with A and B sharing the first cell.
                If mgrid_overlay = enGridOverlay.Right Then
                    layer = (layer + 1) Mod 2
                End If
                If mgrid_overlay <> enGridOverlay.Right OrElse layer = 0 Then
                    cell.X += mgrid_csize.Width + gap.X
                End If
            Next
            If mgrid_overlay = enGridOverlay.Down Then
                row_layer = (row_layer + 1) Mod 2
            End If
            If row_layer = 0 Then
                cell.Y += mgrid_csize.Height + gap.Y
            End If
        Next

        If mgrid_overlay <> enGridOverlay.No Then
            ' Both layers are passed to draw_image with GridBitmap(0) and GridBitmap(1) before
            ' layer 1 is merged. The call with GridBitmap(0) therefore receives layer 0 without
            ' the overlay.
            draw_image(GridBitmap(0), g, bmps(0), image_size, PointF.Empty, enDrawOrgin.orgLeftTop, False, Nothing)
            draw_image(GridBitmap(1), g, bmps(1), image_size, PointF.Empty, enDrawOrgin.orgLeftTop, False, Nothing)
            With bmps(1)
                rect = New Rectangle(0, 0, .Width, .Height)
                grs(0).DrawImage(bmps(1), rect, 0, 0, .Width, .Height, GraphicsUnit.Pixel, attrs(2))
            End With
        End If
        ' The final image drawn to the target is layer 0, which in overlay styles already includes
        ' layer 1 merged through the colour key.
        draw_image(g, bmps(0), image_size, PointF.Empty, enDrawOrgin.orgLeftTop, False, Nothing)

        ' The attributes, Graphics objects and bitmaps made in this call are disposed once the
        ' result has been drawn.
        For i = 0 To attrs.Length - 1
            If attrs(i) IsNot Nothing Then
                attrs(i).Dispose()
            End If
        Next
        For i = 0 To grs.Length - 1
            If grs(i) IsNot Nothing Then
                grs(i).Dispose()
            End If
        Next
        For i = 0 To bmps.Length - 1
            If bmps(i) IsNot Nothing Then
                bmps(i).Dispose()
            End If
        Next

        ' Reports success only if at least one image was drawn. A key list with no images gives
        ' False even though the background has been drawn.
        Return draw_count > 0
    End Function

End Class
End Namespace
