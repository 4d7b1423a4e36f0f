' Draws one layout field onto a Graphics and keeps what is needed to redraw and select it: a
' cached bitmap (mbitmap_buffer), the field's outline in pixels (marea_o, marea_pt), handle
' squares (marea_gh) and the outline in mm. Draw is the entry point. It stores the layout, scale,
' location and draw flag in fields that the private helpers read, then dispatches by field type.
' The image helpers call calculate_rotate, which rewrites marea_o and marea_pt to the rotated
' bounds, render into mbitmap_buffer, and paint it with draw_bitmap_buffer. Block fields load a
' sub-layout and call each child's Draw with this field as parent. The rest holds DataMatrix and
' DataBar properties, constructor defaults, disposal and the general, placement and display
' properties.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Xml
Imports System.Xml.Serialization
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility


Namespace Luna
Partial Public Class clsLayoutField
    Implements IDisposable

#Region "private"
    ''' <summary>
    ''' Loads the referenced block, draws each of its child fields into a temporary bitmap, and
    ''' hands that bitmap to draw_image, which rotates it into mbitmap_buffer and paints it. Returns
    ''' True only when at least one child reported a successful draw, counted in retc. When a buffer
    ''' exists and bit 1 of mdraw_flag is clear, the children are not drawn again and the cached
    ''' buffer is painted instead.
    ''' </summary>
    Private Function field_draw_block(ByVal g As Graphics) As Boolean
        Dim retc As Integer = 0
        Dim bitimg As Bitmap = Nothing
        Dim offset As New PointF(0.0F, 0.0F)
        Dim DIR_New As Single

        ' Target DPI passed on to the child layout; it is set to zero further down when the block
        ' is stretched to fit the field size.
        DIR_New = mdraw_layout.TargetDpi

        ' Cached path. mblock_size still holds the size from the last rebuild, and True is
        ' returned without drawing any child.
        If mbitmap_buffer IsNot Nothing AndAlso (mdraw_flag And 1) = 0 Then
            'バッファ描画
            draw_bitmap_buffer(g, mblock_size, offset, enDrawOrgin.orgLeftTop, False)
            Return True
        End If

        FontNotFound = False
        '印刷面呼出
        If mblock Is Nothing OrElse (mdraw_flag And 1) <> 0 Then
            Dim rc As Boolean = False
            ' The label's ErrorMessageEnable setting is switched off for the load attempts and
            ' restored from old_errmessage afterward, whatever the outcome.
            Dim old_errmessage As Boolean = ParentLabel.ErrorMessageEnable
            Dim err_msg As String = ""

            ParentLabel.ErrorMessageEnable = False
            mblock = New clsLayout.clsLayoutBlock
            ' Lookup order: first by full name with an empty group, then by group plus short name.
            ' On success err_msg carries back the resolved name rather than an error text.
            If mblock_fullname.Length > 0 Then
                rc = mparent_label.LoadBlock("", mblock_fullname, mblock, err_msg)
            End If

            If rc = False Then
                If mblock_name.Length > 0 Then
                    rc = mparent_label.LoadBlock(mblock_group, mblock_name, mblock, err_msg)
                    ' A block found by group and name, with no full name known yet, stores the
                    ' returned name as the full name, so the next reload takes the first branch.
                    If rc AndAlso mblock_fullname.Length = 0 Then
                        mblock_fullname = err_msg
                    End If
                End If
            Else
                ' A successful full-name load keeps the resolved name and derives mblock_name from
                ' it without its extension.
                mblock_fullname = err_msg
                mblock_name = clsFileName.GetFileNameWithoutExtension(mblock_fullname, "")
            End If
            ParentLabel.ErrorMessageEnable = old_errmessage

        End If

        '項目数確認（０なら終り）
        If mblock.Fields.Count = 0 Then Return False


        '拡大率計算
        mblock_size = mfield_size

        ' Scale handed to the child layout: either computed from fitting the block into the field,
        ' or the layout's scale unchanged.
        Dim aryscale As PointF

        ' No alignment and a field size set: one field dimension is kept and the other follows the
        ' block's aspect ratio. Example: field width 40 and block 20×10 give height 40×10/20 = 20
        ' and scaleX = draw scale × 40/20. With width 0 and height 15 the width becomes 15×20/10 =
        ' 30.
        If mblock_alignment = clsLayoutFormat.enAlignment.No AndAlso mfield_size.IsEmpty = False Then
            'ブロックサイズに適用しないときは、
            'フィールドのサイズに、ブロックのサイズを収める
            Dim block_size As SizeF = mblock.Size
            If mblock_size.Width = 0.0F Then
                mblock_size.Width = mblock_size.Height * (block_size.Width / block_size.Height)
            Else
                mblock_size.Height = mblock_size.Width * (block_size.Height / block_size.Width)
            End If

            Dim scaleX As Single = mdraw_scale.X * mblock_size.Width / block_size.Width
            Dim scaleY As Single = mdraw_scale.Y * mblock_size.Height / block_size.Height

            aryscale = New PointF(scaleX, scaleY)

            ' The children are drawn at the stretched scale, so a positive target DPI is cleared
            ' for them.
            If mdraw_layout.TargetDpi > 0.0F Then DIR_New = 0

        Else
            ' With no alignment, or no field size, the block is drawn at its own size. With an
            ' alignment and a field size, mblock_size stays the field size and the block is
            ' shifted inside it below. Either way the layout's own scale is used.
            If mblock_alignment = clsLayoutFormat.enAlignment.No OrElse mfield_size.IsEmpty Then
                mblock_size = mblock.Size
            End If

            aryscale = mdraw_layout.Scale
        End If

        Dim siz As SizeF
        ' A size that the Bitmap constructor rejects, such as a zero width or height in pixels,
        ' ends the draw with False.
        Try
            siz = ScaleSizetoPixel(mblock_size)
            bitimg = New Bitmap(CInt(siz.Width), CInt(siz.Height))
        Catch ex As Exception
            Return False
        End Try

        ' The child layout copies the parent's drawing settings except Scale and TargetDpi, which
        ' come from the computation above. It is disposed at End Using.
        Using lay As New clsLayout
            With lay
                .FaceIndex = mdraw_layout.FaceIndex
                .Bounds = mdraw_layout.Bounds
                .Scale = aryscale
                .BackColor = mdraw_layout.BackColor
                .Culture = mdraw_layout.Culture
                .DrawFlag = mdraw_layout.DrawFlag
                .Dpi = mdraw_layout.Dpi
                .TargetDpi = DIR_New
            End With

            ' The bitmap is cleared to RawBackColor. draw_bitmap_buffer later keys out that exact
            ' color when BackColor is Transparent.
            Dim gr As Graphics = Graphics.FromImage(bitimg)
            gr.ResetTransform()
            gr.Clear(RawBackColor)

            ' Uses the target's smoothing mode, which Draw may already have switched to antialias.
            gr.SmoothingMode = g.SmoothingMode

            '中身の描画
            '合致している場合は位置調整も行う
            Dim locar As SizeF
            ' RectangleAlign returns a shift in mm for placing the block inside the field; it is
            ' added to every child's location for this draw only.
            If mblock_alignment <> clsLayoutFormat.enAlignment.No AndAlso Not mfield_size.IsEmpty Then
                Dim aligndist As PointF = clsLayoutFormat.RectangleAlign(mfield_size, mblock.Size, mblock_alignment)
                locar = New SizeF(aligndist.X, aligndist.Y)
            Else
                locar = SizeF.Empty
            End If

            ' Nested block fields are skipped, so blocks never recurse. Each child gets the parent
            ' label and UpdateFlag, which makes it rebuild its own buffer. Passing Me as parent
            ' tells the child not to add the layout bounds offset, because the temporary bitmap is
            ' its origin.
            For Each m As clsLayoutField In mblock.Fields
                With m
                    If .Type = enFieldType.Block Then Continue For
                    .ParentLabel = ParentLabel
                    .UpdateFlag = True
                    If .Print = True Then
                        Dim lok As PointF = .Location
                        ' The child's stored location is shifted only for the duration of its Draw
                        ' call; lok restores it afterward, so the loaded block keeps its original
                        ' coordinates.
                        .Location = PointF.Add(.Location, locar)
                        .FieldOutlineColor = FieldOutlineColor
                        .FieldOutlineBold = FieldOutlineBold
                        If .Draw(lay, gr, Me) Then
                            retc += 1
                        End If
                        .Location = lok
                    End If
                End With
            Next
            gr.Dispose()
        End Using


        ' Reaching this line means the buffer was missing or the rebuild bit was set, so
        ' draw_image always regenerates mbitmap_buffer from bitimg here, anchored at the top-left
        ' corner with no offset.
        draw_image(g, bitimg, mblock_size, offset, enDrawOrgin.orgLeftTop)

        ' bitimg is only the source for the rotated copy in mbitmap_buffer, so it can be released
        ' once draw_image returns.
        If bitimg IsNot Nothing Then bitimg.Dispose()
        Return (retc > 0)
    End Function

#End Region

#Region "プロパティ"
    ''' <summary>
    ''' GS1 DataBar の種類を指定
    ''' </summary>
    <System.ComponentModel.Description("GS1 DataBar の種類を指定"), _
    PropertyDisplayName("種別"), _
    System.ComponentModel.DefaultValue(GetType(enFieldBarcodeDataBarType), "DataBar"), _
    Category("種別_バーコード(DataBar)"), _
    EnableByTypeAttribute(enFieldType.Barcode)> _
    Public Property BarcodeDataBarType() As enFieldBarcodeDataBarType
        Get
            Return _BarcodeDataBarType
        End Get
        Set(ByVal value As enFieldBarcodeDataBarType)
            _BarcodeDataBarType = value
        End Set
    End Property


    ''' <summary>
    ''' Stacked, Stacked Omni, Expanded Stackedで有効
    ''' </summary>
    <System.ComponentModel.Description("セパレーターのモジュール数指定(1~～99) Stacked, Stacked Omni, Expanded Stackedで有効"), _
        PropertyDisplayName("セパレーター"), _
        System.ComponentModel.DefaultValue(GetType(Integer), "8"), _
        System.ComponentModel.Category("種別_バーコード(DataBar)"), _
        EnableByTypeAttribute(enFieldType.Barcode)> _
    Public Property BarcodeDataBarSeparator() As Integer
        Set(ByVal value As Integer)
            ' The value is stored as given; this setter applies no range check.
            _BarcodeDataBarSeparator = value
        End Set
        Get
            Return _BarcodeDataBarSeparator
        End Get
    End Property

    ''' <summary>
    ''' Maps each DataBar kind to one letter, F through K, in the order of the cases. Any value not
    ''' listed yields F, the same letter as plain DataBar.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property BarcodeDataBarTypeBLP() As Char
        Get
            Dim c As Char = "F"c

            Select Case Me.BarcodeDataBarType
                Case enFieldBarcodeDataBarType.DataBar
                    c = "F"c
                Case enFieldBarcodeDataBarType.DataBarStacked
                    c = "G"c
                Case enFieldBarcodeDataBarType.DataBarStackedOmni
                    c = "H"c
                Case enFieldBarcodeDataBarType.DataBarLimited
                    c = "I"c
                Case enFieldBarcodeDataBarType.DataBarExpanded
                    c = "J"c
                Case enFieldBarcodeDataBarType.DataBarExpandedStacked
                    c = "K"c
            End Select

            Return c
        End Get
    End Property

    ''' <summary>
    ''' 6固定
    ''' </summary>
    <System.ComponentModel.Description("6固定"), _
        PropertyDisplayName("エラー検出レベル"), _
        System.ComponentModel.DefaultValue(GetType(Integer), "6"), _
        System.ComponentModel.Category("種別_バーコード(DataMatrix)"), _
        EnableByTypeAttribute(enFieldType.Barcode)> _
    Public Property BarcodeDataMatrixErrorLevel() As Integer
        Get
            Return _BarcodeDataMatrixErrorLevel
        End Get
        Set(ByVal value As Integer)
            _BarcodeDataMatrixErrorLevel = value
        End Set
    End Property

    <System.ComponentModel.Description("モジュール単位で指定 1～144"), _
PropertyDisplayName("横のサイズ"), _
System.ComponentModel.DefaultValue(GetType(Integer), "10"), _
System.ComponentModel.Category("種別_バーコード(DataMatrix)"), _
EnableByTypeAttribute(enFieldType.Barcode)> _
    Public Property BarcodeDataMatrixSizeW() As Integer
        Get
            Return mbarcode_datamatrix_sizew
        End Get
        Set(ByVal value As Integer)
            ' The new width is stored before the pair is validated, so an invalid pair is kept and
            ' only reported. Because validation runs after each single assignment, going from
            ' 10×10 to 18×8 by setting the width first reports 18×10 before the height arrives.
            mbarcode_datamatrix_sizew = value
            data_matrix_size_check(mbarcode_datamatrix_sizew, mbarcode_datamatrix_sizeh)
        End Set
    End Property

    <System.ComponentModel.Description("モジュール単位で指定 1～144"), _
    PropertyDisplayName("縦のサイズ"), _
    System.ComponentModel.DefaultValue(GetType(Integer), "10"), _
    System.ComponentModel.Category("種別_バーコード(DataMatrix)"), _
    EnableByTypeAttribute(enFieldType.Barcode)> _
    Public Property BarcodeDataMatrixSizeH() As Integer
        Get
            Return mbarcode_datamatrix_sizeh
        End Get
        Set(ByVal value As Integer)
            ' Same store-then-validate order as the width setter, checking the pair as it stands
            ' after this assignment.
            mbarcode_datamatrix_sizeh = value
            data_matrix_size_check(mbarcode_datamatrix_sizew, mbarcode_datamatrix_sizeh)
        End Set
    End Property


    ''' <summary>
    ''' モジュールの1ドットあたりの数を指定(1～)
    ''' </summary>
    <System.ComponentModel.Description("ドット数で指定 1～"), _
    PropertyDisplayName("1モジュールのサイズ"), _
    System.ComponentModel.DefaultValue(GetType(Integer), "1"), _
    System.ComponentModel.Category("種別_バーコード(DataMatrix)"), _
    EnableByTypeAttribute(enFieldType.Barcode)> _
    Public Property BarcodeDataMatrixDot() As Integer
        Get
            Return _BarcodeDataMatrixDot
        End Get
        Set(ByVal value As Integer)
            _BarcodeDataMatrixDot = value
        End Set
    End Property

    ''' <summary>
    ''' データ内容の種類を選択
    ''' </summary>
    <System.ComponentModel.Browsable(False), _
    System.ComponentModel.Description("データ内容の種類を選択します"), _
    PropertyDisplayName("データ内容種別"), _
    System.ComponentModel.DefaultValue(GetType(enFieldBarcodeDataMatrixValueType), "AlphaNumeric"), _
    System.ComponentModel.Category("種別_バーコード(DataMatrix)"), _
    EnableByTypeAttribute(enFieldType.Barcode)> _
    Public Property BarcodeDataMatrixCodeType() As enFieldBarcodeDataMatrixValueType
        Get
            Return _BarcodeDataMatrixCodeType
        End Get
        Set(ByVal value As enFieldBarcodeDataMatrixValueType)
            _BarcodeDataMatrixCodeType = value
        End Set
    End Property

    ''' <summary>
    ''' 英数字：2335 数字:3116 バイナリー:1556
    ''' </summary>
    <System.ComponentModel.Description("英数字：2335 数字:3116 バイナリー:1556"), _
    PropertyDisplayName("データ桁数"), _
System.ComponentModel.DefaultValue(GetType(Integer), "0"), _
System.ComponentModel.Category("種別_バーコード(DataMatrix)"), _
EnableByTypeAttribute(enFieldType.Barcode)> _
    Public Property BarcodeDataMatrixLength() As Integer
        Get
            Return _BarcodeDataMatrixLength
        End Get
        Set(ByVal value As Integer)
            _BarcodeDataMatrixLength = value
        End Set
    End Property


#End Region

#Region "描画"

    ''' <summary>
    ''' Accepts a pair when either side is zero, when (width, height) appears in
    ''' mbarcode_datamatrix_combination in that exact order, or when it is square with a side listed
    ''' in mbarcode_datamatrix_square. Examples: 18×8 passes, while 8×18 is neither listed nor
    ''' square; 10×10 passes and 11×11 does not. A failure is logged only when a parent label is
    ''' set, and the setters ignore the return value.
    ''' </summary>
    Private Function data_matrix_size_check(ByVal w As Integer, ByVal h As Integer) As Boolean
        If (w = 0) Or (h = 0) Then Return True
        Dim s As New Size(w, h)
        If mbarcode_datamatrix_combination.Contains(s) Then Return True
        If mbarcode_datamatrix_square.Contains(w) AndAlso (w = h) Then Return True
        If mparent_label IsNot Nothing Then
            mparent_label.ErrorListAdd(True, String.Format(clsMessage.Text("DataMatrix サイズ指定の組み合わせを確認してください{0}横={1},縦={2}"), vbCrLf, w, h))
        End If
        Return False
    End Function

    ''' <summary>
    ''' フィールドを描画する。位置・大きさ・倍率が変わったとき、UpdateFlag のとき、または DrawFlag の Field/FieldNoBuffer で作り直す。
    ''' parent(ブロック)の中ではブロックの画像が原点なので Bounds の位置を足さない。
    ''' </summary>
    Public Function Draw(ByVal layout As clsLayout, ByVal g As Graphics, ByVal parent As clsLayoutField) As Boolean
        ' Layout, bounds, background and flag are cached first, because every per-type drawer and
        ' helper reads these fields instead of taking parameters.
        Dim ret As Boolean = False
        mdraw_layout = layout
        mdraw_bounds = layout.Bounds
        mdraw_backcolor = layout.BackColor
        mdraw_flag = layout.DrawFlag
        ' Pixel location is the mm location times the scale; for example, (10, 5) at scale (8, 8)
        ' gives (80, 40). Top-level fields add the layout bounds location.
        Dim loc As New Point(CInt(mfield_location.X * layout.Scale.X), CInt(mfield_location.Y * layout.Scale.Y))
        If parent Is Nothing Then loc.Offset(mdraw_bounds.Location)
        Dim siz As Size = New SizeF(mfield_size.Width * layout.Scale.X, mfield_size.Height * layout.Scale.Y).ToSize
        ' Compares against the values stored by the previous call. Any change, a pending
        ' UpdateFlag, or FieldNoBuffer adds the Field bit, which makes the drawers rebuild their
        ' buffers.
        If mupdate_draw OrElse layout.Scale <> mdraw_scale OrElse loc <> mscaled_location OrElse siz <> mscaled_size OrElse (mdraw_flag And enDrawFlag.FieldNoBuffer) <> 0 Then
            mdraw_flag = mdraw_flag Or enDrawFlag.Field
        End If
        ' These values are stored after the comparison, ready for the next call.
        mdraw_scale = layout.Scale
        mscaled_location = loc
        mscaled_size = siz
        ' An unrotated outline is set on rebuild or first draw. Drawers that call calculate_rotate
        ' overwrite marea_o and marea_pt with the rotated bounds.
        If (mdraw_flag And enDrawFlag.Field) <> 0 OrElse marea_pt Is Nothing Then
            marea_o = New Rectangle(loc, siz)
            marea_pt = New Point() {marea_o.Location, New Point(marea_o.Right, marea_o.Top), New Point(marea_o.Right, marea_o.Bottom), New Point(marea_o.Left, marea_o.Bottom)}
        End If
        If mvisible Then
            ' The state is saved and restored so that smoothing or transforms set by a drawer do
            ' not affect later drawing on g.
            Dim stt As GraphicsState = g.Save()
            If (mdraw_flag And enDrawFlag.AntiAlias) <> 0 Then g.SmoothingMode = SmoothingMode.AntiAlias
            ' A type with no case here leaves ret False and draws nothing.
            Select Case mfield_type
                Case enFieldType.Text : ret = field_draw_text(g)
                Case enFieldType.Barcode : ret = field_draw_barcode(g)
                Case enFieldType.Image : ret = field_draw_image(g)
                Case enFieldType.GridImage : ret = field_draw_gridimage(g)
                Case enFieldType.Shape : ret = field_draw_shape(g)
                Case enFieldType.Block : ret = field_draw_block(g)
                Case enFieldType.Rfid : ret = field_draw_rfid(g)
                Case enFieldType.SyntheticSymbol : ret = field_draw_syntheticsymbol(g)
            End Select
            g.Restore(stt)
        End If
        ' The update request is consumed here, so the next call reuses the buffer unless something
        ' changes.
        mupdate_draw = False
        marea_i = marea_o
        ' One 6×6 handle square centered on each outline corner; draw_attribute paints them when
        ' the field is selected.
        marea_gh = Array.ConvertAll(marea_pt, Function(p As Point) New Rectangle(p.X - 3, p.Y - 3, 6, 6))
        ' mm の外接矩形(Location と同じ原点)
        Dim org As Point = If(parent Is Nothing, mdraw_bounds.Location, Point.Empty)
        ' Converts the pixel outline back to mm. Top-level fields subtract the bounds location, so
        ' the result uses the same origin as Location.
        marea_outside_mm = New RectangleF(ScaleXfromPixel(marea_o.X - org.X), ScaleYfromPixel(marea_o.Y - org.Y), ScaleXfromPixel(marea_o.Width), ScaleYfromPixel(marea_o.Height))
        ' 範囲外検査: 面からはみ出したフィールドをパターンのエラーに追加
        If mover AndAlso parent Is Nothing AndAlso mparent_label IsNot Nothing AndAlso Not New RectangleF(PointF.Empty, mparent_label(layout.FaceIndex).Size).Contains(marea_outside_mm) Then
            mparent_label.ErrorListAdd(False, Me, clsMessage.Text("フィールドがパターンの範囲外にあります"))
        End If
        ' The selection outline and handles are skipped while printing or when NoHandle is set.
        If (mdraw_flag And (enDrawFlag.Printing Or enDrawFlag.NoHandle)) = 0 Then draw_attribute(g)
        Return ret
    End Function

    ''' <summary>
    ''' siz(ピクセル)を mangle 回転した外接矩形を marea_o、その角を marea_pt にし、画像の左上が来る marea_o 内の位置を loc に返す。
    ''' orgmode の角(左下/左上)を mscaled_location に ofs(mm、回転する)を足した点に合わせる。
    ''' </summary>
    Private Sub calculate_rotate(ByRef loc As Point, ByVal siz As SizeF, ByVal ofs As PointF, Optional ByVal orgmode As enDrawOrgin = enDrawOrgin.orgLeftBottom)
        ' Rotates the four corners of the pixel size about the origin. At 90° a 100×50 size gives
        ' corners (0,0), (0,100), (−50,100) and (−50,0).
        Dim rad As Double = mangle * Math.PI / 180
        Dim c As Double = Math.Cos(rad), s As Double = Math.Sin(rad)
        Dim pts() As PointF = {PointF.Empty, New PointF(siz.Width, 0), New PointF(siz.Width, siz.Height), New PointF(0, siz.Height)}
        For i As Integer = 0 To 3
            pts(i) = New PointF(CSng(pts(i).X * c - pts(i).Y * s), CSng(pts(i).X * s + pts(i).Y * c))
        Next
        ' The anchor is the scaled location plus the offset, rotated by adjust_rotate_offset.
        Dim anchor As PointF = mscaled_location
        adjust_rotate_offset(anchor, ofs)
        ' org is where the image origin must go so that the chosen corner lands on the anchor:
        ' corner 0 for top-left, corner 3 for the default bottom-left. At 90° with anchor (200,
        ' 300), corner 3 is (−50, 0), so org = (250, 300).
        Dim org As PointF = PointF.Subtract(anchor, New SizeF(pts(If(orgmode = enDrawOrgin.orgLeftTop, 0, 3))))
        Dim xmin As Single = Single.MaxValue, ymin As Single = Single.MaxValue, xmax As Single = Single.MinValue, ymax As Single = Single.MinValue
        ' marea_pt becomes the rotated corners and marea_o their bounding box, rounded outward. In
        ' the example the corners span x 200–250 and y 300–400, so marea_o is 50×100 at (200,
        ' 300).
        ReDim marea_pt(3)
        For i As Integer = 0 To 3
            pts(i) = PointF.Add(pts(i), New SizeF(org))
            marea_pt(i) = Point.Round(pts(i))
            xmin = Math.Min(xmin, pts(i).X) : ymin = Math.Min(ymin, pts(i).Y)
            xmax = Math.Max(xmax, pts(i).X) : ymax = Math.Max(ymax, pts(i).Y)
        Next
        marea_o = Rectangle.FromLTRB(CInt(Math.Floor(xmin)), CInt(Math.Floor(ymin)), CInt(Math.Ceiling(xmax)), CInt(Math.Ceiling(ymax)))
        ' loc is org relative to marea_o, here (50, 0). Translating to it and rotating places the
        ' image exactly inside a buffer of marea_o's size.
        loc = Point.Round(New PointF(org.X - marea_o.X, org.Y - marea_o.Y))
    End Sub

#Region "特殊描画"


    ''' <summary>
    ''' Only for a selected field: a dashed outline (4 on, 2 off) along marea_pt, which follows
    ''' rotation when calculate_rotate ran, then white handle squares with black borders. A zero pen
    ''' width draws one pixel wide whatever the transform.
    ''' </summary>
    Private Sub draw_attribute(ByVal g As Graphics)

        If mselect AndAlso marea_pt IsNot Nothing Then
            Using pen As New Pen(Color.Blue, 0.0F)
                pen.DashPattern = New Single() {4, 2}
                pen.DashStyle = DashStyle.Custom
                g.DrawPolygon(pen, marea_pt)
            End Using
            For Each rc As Rectangle In marea_gh
                g.FillRectangle(Brushes.White, rc)
                g.DrawRectangle(Pens.Black, rc)
            Next
        End If
    End Sub


    '**********************************
    ' 描画系(Graphicsを使わない)
    '**********************************
    Private Function draw_image(ByVal g As Graphics, ByVal img As Image, ByVal siz As SizeF, ByVal ofs As PointF, ByVal orgmode As enDrawOrgin, Optional ByVal transparent As Boolean = False, Optional ByVal ia As ImageAttributes = Nothing) As Boolean
        '(A)Bitmapにしてから拡大
        '(B)GraphisのTraslate Rotate Scaleを組み合わせてから描画
        If mbitmap_buffer Is Nothing OrElse (mdraw_flag And 1) <> 0 Then
            ' The buffer is rebuilt only when it is missing or bit 1 of mdraw_flag is set;
            ' otherwise img is not used and the cached buffer is painted. With a Nothing img and
            ' no buffer, the result is False.
            If img IsNot Nothing Then
                draw_image(mbitmap_buffer, g, img, siz, ofs, orgmode, transparent, ia)
            End If
        End If
        Return draw_bitmap_buffer(g, siz, ofs, orgmode, transparent)
    End Function
    ''' <summary>
    ''' The result is written into the caller's variable through bmp_dst, disposing whatever it held
    ''' before. calculate_rotate must run first because the new bitmap takes marea_o's size.
    ''' </summary>
    Private Function draw_image(ByRef bmp_dst As Bitmap, ByVal g As Graphics, ByVal img As Image, ByVal siz As SizeF, ByVal ofs As PointF, ByVal orgmode As enDrawOrgin, Optional ByVal transparent As Boolean = False, Optional ByVal ia As ImageAttributes = Nothing) As Boolean
        Dim siz_p As SizeF = ScaleSizetoPixel(siz)
        Dim ofs_p As New Point(0, 0)

        calculate_rotate(ofs_p, siz_p, ofs, orgmode)

        If bmp_dst IsNot Nothing Then
            bmp_dst.Dispose()
            bmp_dst = Nothing
        End If

        Try
            ' When the area is too small or too large for a Bitmap, False is returned and bmp_dst
            ' is left Nothing.
            bmp_dst = New Bitmap(marea_o.Width, marea_o.Height)
        Catch ex As Exception
            Return False
        End Try

        Using gr As Graphics = Graphics.FromImage(bmp_dst)
            With gr
                .ResetTransform()
                .Clear(RawBackColor)
                ' Translating and then rotating maps the image's top-left corner to loc, inside
                ' the buffer.
                .TranslateTransform(ofs_p.X, ofs_p.Y)
                .RotateTransform(mangle)
                .SmoothingMode = g.SmoothingMode

                Dim fra As New Rectangle(0, 0, CInt(siz_p.Width), CInt(siz_p.Height))
                If ia Is Nothing Then
                    .DrawImage(img, fra)
                Else
                    ' With ImageAttributes, the source is copied to a Bitmap and drawn using its
                    ' full pixel rectangle as the source.
                    Using b As New Bitmap(img)
                        .DrawImage(b, fra, 0, 0, b.Width, b.Height, GraphicsUnit.Pixel, ia)
                    End Using
                End If

            End With
        End Using
        Return True

    End Function
    ''' <summary>
    ''' Composites two images into mbitmap_buffer and paints it. img1 sets the rotated area through
    ''' calculate_rotate. img2 is placed at ofs2, converted to pixels, inside the same rotated
    ''' frame, so it turns with img1. img1 is drawn without a null test, so callers pass a real
    ''' image.
    ''' </summary>
    Private Function draw_image(ByVal g As Graphics, ByVal img1 As Image, ByVal siz1 As SizeF, ByVal ofs1 As PointF, ByVal img2 As Image, ByVal siz2 As SizeF, ByVal ofs2 As PointF, ByVal orgmode As enDrawOrgin, Optional ByVal ia As ImageAttributes = Nothing) As Boolean
        Dim siz_p As SizeF = ScaleSizetoPixel(siz1)
        Dim ofs_p As New Point(0, 0)

        calculate_rotate(ofs_p, siz_p, ofs1, orgmode)
        If mbitmap_buffer IsNot Nothing Then
            mbitmap_buffer.Dispose()
            mbitmap_buffer = Nothing
        End If

        Try
            mbitmap_buffer = New Bitmap(marea_o.Width, marea_o.Height)
        Catch ex As Exception
            Return False
        End Try

        Using gr As Graphics = Graphics.FromImage(mbitmap_buffer)
            With gr
                .ResetTransform()
                .Clear(RawBackColor)
                .TranslateTransform(ofs_p.X, ofs_p.Y)
                .RotateTransform(mangle)
                .SmoothingMode = g.SmoothingMode

                Dim fra1 As New Rectangle(0, 0, CInt(siz_p.Width), CInt(siz_p.Height))
                If ia Is Nothing Then
                    .DrawImage(img1, fra1)
                Else
                    .DrawImage(img1, fra1, 0, 0, img1.Width, img1.Height, GraphicsUnit.Pixel, ia)
                End If

                If img2 IsNot Nothing Then
                    Dim siz2_p As SizeF = ScaleSizetoPixel(siz2)
                    Dim fra2 As New Rectangle(CInt(ScaleXtoPixel(ofs2.X)), CInt(ScaleYtoPixel(ofs2.Y)), CInt(siz2_p.Width), CInt(siz2_p.Height))
                    If ia Is Nothing Then
                        .DrawImage(img2, fra2)
                    Else
                        Using b2 As New Bitmap(img2)
                            .DrawImage(b2, fra2, 0, 0, b2.Width, b2.Height, GraphicsUnit.Pixel, ia)
                        End Using
                    End If
                End If
            End With
        End Using
        Return draw_bitmap_buffer(g, siz1, ofs1, orgmode)

    End Function

    ''' <summary>
    ''' Paints the whole buffer into marea_o using a three-point destination (top-left, top-right,
    ''' bottom-left) with the same pixel size as the source, so no scaling occurs. On the cached
    ''' path Draw leaves marea_o from the last rebuild, so the buffer appears where it was last
    ''' placed.
    ''' </summary>
    Private Function draw_bitmap_buffer(ByVal g As Graphics, ByVal siz As SizeF, ByVal ofs As PointF, ByVal orgmode As enDrawOrgin, Optional ByVal transparent As Boolean = False) As Boolean
        If mbitmap_buffer Is Nothing Then Return False
        Dim imgatr As ImageAttributes
        Dim destPara() As Point
        Dim srcRect As New Rectangle(0, 0, marea_o.Width, marea_o.Height)

        destPara = New Point(2) {marea_o.Location, New Point(marea_o.Right, marea_o.Top), New Point(marea_o.Left, marea_o.Bottom)}
        imgatr = New ImageAttributes
        '透過設定の場合は、白地を透過指定
        If mback_color = Color.Transparent Then
            imgatr.SetColorKey(RawBackColor, RawBackColor)
        End If
        '不透過設定
        If mopacity < 100 Then
            Dim mx As ColorMatrix = New ColorMatrix
            mx.Matrix33 = CSng(mopacity / 100.0)
            imgatr.SetColorMatrix(mx)
        End If

        g.DrawImage(mbitmap_buffer, destPara, srcRect, GraphicsUnit.Pixel, imgatr)
        imgatr.Dispose()
        Return True
    End Function
    ''' <summary>
    ''' Draws directly on the target with no buffer. It translates to the scaled location plus the
    ''' rotated offset, rotates, draws with the image's top-left at that point, and restores the
    ''' state.
    ''' </summary>
    Private Sub draw_metafile(ByVal g As Graphics, ByVal img As Image, ByVal siz As SizeF, ByVal ofs As PointF)
        Dim stt As GraphicsState
        Dim offset As PointF

        stt = g.Save()
        offset = CType(mscaled_location, PointF)

        adjust_rotate_offset(offset, ofs)

        g.TranslateTransform(offset.X, offset.Y)
        g.RotateTransform(mangle)

        g.DrawImage(img, New RectangleF(PointF.Empty, ScaleSizetoPixel(siz)))

        g.Restore(stt)

    End Sub
    ''' <summary>
    ''' Rotates an mm offset by the field angle using polar form, then converts each axis to pixels
    ''' and adds it to dst. Example: offset (10, 0) at 90° has length 10 and angle 0, giving (≈0,
    ''' 10) mm before conversion. At 0° the trigonometry is skipped.
    ''' </summary>
    Private Sub adjust_rotate_offset(ByRef dst As PointF, ByVal ofs As PointF)
        '回転座標と原点座標の再計算
        Dim ofsm As SizeF
        If Not mangle = 0.0F Then
            Dim rad, dist_i As Double

            dist_i = Math.Sqrt(ofs.X * ofs.X + ofs.Y * ofs.Y)
            rad = Math.Atan2(ofs.Y, ofs.X)
            Dim deg As Double = mangle * (Math.PI / 180)
            ofsm = New SizeF(ScaleXtoPixel(Math.Cos(rad + deg) * dist_i), ScaleYtoPixel(Math.Sin(rad + deg) * dist_i))
        Else
            ofsm = New SizeF(ScaleXtoPixel(ofs.X), ScaleYtoPixel(ofs.Y))

        End If
        dst = PointF.Add(dst, ofsm)

    End Sub


#End Region

#Region "コンストラクタ"
    ''' <summary>
    ''' XML とコピー用。XmlSerializer は DefaultValue と同じ値を書かないので、ここでその値から始める。
    ''' </summary>
    Public Sub New()
        _Barcode2of5Type = enFieldBarcode2of5Type.Interleaved
        mbarcode_string = "" : mbarcode_type = enFieldBarcodeType.JAN : mbarcode_cmm = ""
        mbarcode_zoom = 100 : mbarcode_human = True : mbarcode_fontname = "OCR-B" : mbarcode_check = True
        mbarcode_blackratio = 100 : mbarcode_element = 0.508F : mbarcode_ratio = 2.0F
        mbarcode_start_char = "a"c : mbarcode_stop_char = "a"c : mbarcode_check_pattern = enFieldBarcodeCheckPattern.Md10W3
        mbarcode_qr_model = enFieldBarcodeQrModel.QRModel2 : mbarcode_qr_level = enFieldBarcodeQrLevel.QRLevelM
        mbarcode_pdf_ratio = 1.0F
        _BarcodeDataBarType = enFieldBarcodeDataBarType.DataBar : _BarcodeDataBarSeparator = 8
        mbarcode_datamatrix_sizew = 10 : mbarcode_datamatrix_sizeh = 10
        ' Width×height pairs accepted by data_matrix_size_check in this exact order, together with
        ' the square sides in the next table.
        mbarcode_datamatrix_combination = New Size() {New Size(18, 8), New Size(32, 8), New Size(26, 12), New Size(36, 12), New Size(36, 16), New Size(48, 16)}
        mbarcode_datamatrix_square = New Integer() {10, 12, 14, 16, 18, 20, 22, 24, 26, 32, 36, 40, 44, 48, 52, 64, 72, 80, 88, 96, 104, 120, 132, 144}
        _BarcodeDataMatrixErrorLevel = 6 : _BarcodeDataMatrixDot = 1
        mname = "" : mcomment = "" : mvisible = True : minput = True : mprint = True
        mhead_index = clsPrinterInfo.enPrinterHead.HeadDefault
        mfore_color = Color.Black : mfore_color2 = Color.Transparent : mback_color = Color.Transparent : mfill_color = Color.Transparent
        mopacity = 100
        mfont_name = "ＭＳ ゴシック" : mfont_size = New SizeF(0.0F, 3.5F)
        mfile_name = "" : mscript_function = "" : mscript_value = ""
        _ValueCopyFieldName = "" : _FieldOutlineColor = Color.White
        mshape_type = enFieldShapeType.Line : mline_bold = 0.2F : mline_pattern = New Integer() {1, 1}
        mline_join = Drawing2D.LineJoin.Miter
        _OutlineImageStep = 1
        mimage_file = ""
        mgrid_fullname = "" : mgrid_name = "" : mgrid_group = "" : mgrid_keycrlf = True : mgrid_keytext = ""
        ' Two slots for grid bitmaps, disposed one by one in Dispose.
        mgrid_bitmap = New Bitmap() {Nothing, Nothing}
        mimp_itemname = "" : mnum_varname = "" : mtable_fullname = "" : mtable_name = "" : mtable_sheet = ""
        mtable_encode = "" : mtable_codepage = 932 : mtable_column = "" : mtable_key_column = "" : mtable_key_text = ""
        mtable_value = "" : mtable_error = "" : mword_name = "" : mword_code = ""
        mselect_sheet_names = New String() {} : mselect_column_names = New String() {} : mselect_key_values = New String() {}
        mrfid_epc = "" : mrfid_tid = "" : mrfid_user = "" : mrfid_reserved = ""
        mrfid_access_password = "00000000" : mrfid_kill_password = "00000000"
        mrfid_epc_address = "0000" : mrfid_tid_address = "0000" : mrfid_user_address = "0000" : mrfid_reserved_address = "0000"
        mrfid_epc_length = "0000" : mrfid_tid_length = "0000" : mrfid_user_length = "0000" : mrfid_reserved_length = "0000"
        mrfid_rfchannel = 5 : mrfid_rt = "0000" : mrfid_it = "0000" : mrfid_cst = "0000" : mrfid_rfl = "0000" : mrfid_txpower = 500
        RfidDisplayFontName = "ＭＳ ゴシック" : RfidDisplayFontPoint = 5 : RfidSelect = enFieldRfIdSelect.EPC
        RfidEPCLock = enFieldRfIdLock.None : RfidUserDataLock = enFieldRfIdLock.None : RfidTIDLock = enFieldRfIdLock.None
        RfidReservedLock = enFieldRfIdLock.None : RfidAccessPasswordLock = enFieldRfIdLock.None : RfidKillPasswordLock = enFieldRfIdLock.None
        RfidImportEPCItemName = "" : RfidImportUserDataItemName = "" : RfidImportTIDItemName = ""
        RfidImportReservedItemName = "" : RfidImportAccessPasswordItemName = "" : RfidImportKillPasswordItemName = ""
        SyntheticSymbolType = enFieldSyntheticSymbolType.Type1 : SyntheticSymbolText = "" : SyntheticSymbolSecurityLevel = 1
        SyntheticSymbolColumn = 1 : SyntheticSymbolHeight = 10 : SyntheticSymbolDotW = 2 : SyntheticSymbolDotH = 6 : SyntheticSymbolSeparatorH = 1
        mtext_type = enFieldTextType.WindowsFont : mtext_string = "" : mtext_format_custom = "" : mtext_format_vb6 = ""
        mtext_grid_bold = 0.2F
        mtext_kinsoku_header = "" : mtext_kinsoku_trailer = "" : mtext_kinsoku_overtrail = "" : mtext_itemize_header = ""
        TextAutosizeScaleValue = 95 : TextAutosizeLimitPoint = 3.0F
        mblock_name = "" : mblock_fullname = "" : mblock_group = ""
    End Sub

    ''' <summary>
    ''' subtype は種別ごとの副種別(文字:enFieldTextType, バーコード:enFieldBarcodeType, 図形:enFieldShapeType)、0 は既定のまま。
    ''' </summary>
    Public Sub New(ByVal plabel As clsLabel, ByVal ptype As enFieldType, ByVal subtype As Integer)
        ' Me.New() runs first so every default is in place. A subtype of 0 keeps the default, and
        ' a subtype for a type other than Text, Barcode or Shape is ignored. The cast does not
        ' check that the number is a defined enum member.
        Me.New()
        mparent_label = plabel
        mfield_type = ptype
        If subtype = 0 Then Exit Sub
        Select Case ptype
            Case enFieldType.Text
                mtext_type = CType(subtype, enFieldTextType)
            Case enFieldType.Barcode
                mbarcode_type = CType(subtype, enFieldBarcodeType)
            Case enFieldType.Shape
                mshape_type = CType(subtype, enFieldShapeType)
        End Select
    End Sub
#End Region

    ' 重複する呼び出しを検出するには
    Private disposedValue As Boolean        ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Owned objects with their own Dispose (the block and the table data) are released only
        ' when disposing is True. Bitmaps, the image, the image memory and the grid images are
        ' released on both paths. disposedValue turns later calls into no-ops.
        If Not Me.disposedValue Then
            If disposing Then

                If mblock IsNot Nothing Then
                    mblock.Dispose()
                    mblock = Nothing
                End If

                If mtable_data IsNot Nothing Then
                    mtable_data.Dispose()
                    mtable_data = Nothing
                End If

            End If

            If mbitmap_buffer IsNot Nothing Then
                mbitmap_buffer.Dispose()
                mbitmap_buffer = Nothing
            End If


            If mimage IsNot Nothing Then
                mimage.Dispose()
                mimage = Nothing
            End If

            If mimage_memory IsNot Nothing Then
                ReDim mimage_memory(0)
                mimage_memory = Nothing
            End If

            If mgrid_image_list IsNot Nothing Then
                mgrid_image_list = Nothing
            End If

            ' Each grid bitmap is disposed and its slot cleared; the array itself is kept.
            If mgrid_bitmap IsNot Nothing Then
                For i As Integer = 0 To mgrid_bitmap.Length - 1
                    If mgrid_bitmap(i) IsNot Nothing Then
                        mgrid_bitmap(i).Dispose()
                        mgrid_bitmap(i) = Nothing
                    End If
                Next

            End If


        End If
        Me.disposedValue = True
    End Sub

    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Returns ValueString when no text matrix exists; otherwise returns the matrix text built by
    ''' TextMatrixString with vbCrLf as its argument.
    ''' </summary>
    Public Overrides Function ToString() As String
        If mtext_matrix Is Nothing Then
            Return ValueString
        Else
            Return TextMatrixString(vbCrLf)
        End If
    End Function

#End Region

#Region "[A].全般"

    ''' <summary>
    ''' Not serialized, so it must be set after loading. field_draw_block assigns it to each child
    ''' before drawing.
    ''' </summary>
    <XmlIgnore(), Browsable(False), _
   Category("A.全般"), _
   PropertyDisplayName("親ラベル"), _
   Description("親のラベルオブジェクト")> _
    Public Property ParentLabel() As clsLabel
        Get
            Return mparent_label
        End Get
        Set(ByVal value As clsLabel)
            mparent_label = value

        End Set
    End Property

    ''' <summary>
    ''' フィールドの種別
    ''' </summary>
    <Description("フィールドの種別"), _
    Category("A.全般"), _
    PropertyDisplayName("種別")> _
    Public Property Type() As enFieldType
        Get
            Return mfield_type
        End Get
        Set(ByVal value As enFieldType)
            mfield_type = value
        End Set
    End Property


    ''' <summary>
    ''' フィールドの名称を取得・設定
    ''' </summary>
    <Category("A.全般"), _
    PropertyDisplayName("名前"), _
    Description("フィールドを識別する名称")> _
    Public Property Name() As String
        Get
            Return mname
        End Get
        Set(ByVal value As String)
            mname = value
        End Set
    End Property

    ''' <summary>
    ''' 転記先となるフィールド名称を取得・設定
    ''' </summary>
    <System.ComponentModel.Description("文字内容を複製する対象フィールド名"), _
     PropertyDisplayName("転記先フィールド名"), _
     System.ComponentModel.DefaultValue(GetType(String), ""), _
     System.ComponentModel.Category("A.全般"), _
     System.ComponentModel.Editor(GetType(clsTextEditor), GetType(System.Drawing.Design.UITypeEditor)), _
     System.ComponentModel.TypeConverter(GetType(clsLayoutField.cls_text_string_multi_column_converter))> _
    Public Property ValueCopyFieldName() As String
        Get
            Return _ValueCopyFieldName
        End Get
        Set(ByVal Value As String)
            _ValueCopyFieldName = Value
        End Set
    End Property

    ''' <summary>
    ''' フィールドの注釈を取得・設定
    ''' </summary>
    <Description("フィールドの注釈"), _
    Category("A.全般"), _
    PropertyDisplayName("注釈")> _
    Public Property Comment() As String
        Get
            Return mcomment
        End Get
        Set(ByVal value As String)
            mcomment = value
        End Set
    End Property

    ''' <summary>
    ''' フィールドの選択状態を取得・設定
    ''' </summary>
    <Description("フィールドの選択状態"), _
    Category("A.全般"), _
    PropertyDisplayName("選択状態"), _
    TypeConverter(GetType(clsBooleanTextConverter)), _
    BooleanText("選択", "非選択")> _
    Public Property SelectFlag() As Boolean
        Get
            Return mselect
        End Get
        Set(ByVal value As Boolean)
            mselect = value
        End Set
    End Property

    ''' <summary>
    ''' フィールドのロック状態を取得・設定
    ''' </summary>
    <Description("フィールドのロック状態"), _
    Category("A.全般"), _
    PropertyDisplayName("ロック状態"), _
    TypeConverter(GetType(clsBooleanTextConverter)), _
    BooleanText("ロック", "解除")> _
    Public Property LockFlag() As Boolean
        Get
            Return mlock
        End Get
        Set(ByVal value As Boolean)
            mlock = value
        End Set
    End Property
    ''' <summary>
    ''' True when either this field's own lock or the parent label's LabelInfo.LockFlag is set.
    ''' LockFlag by itself reflects only the field's own lock.
    ''' </summary>
    Public Function IsLocked() As Boolean
        Dim retc As Boolean = LockFlag
        If mparent_label IsNot Nothing Then
            If mparent_label.LabelInfo.LockFlag Then
                retc = True
            End If
        End If
        Return retc
    End Function


#End Region

#Region "[B].配置"
    ''' <summary>
    ''' フィールドの座標を取得・設定
    ''' </summary>
    <Description("フィールドの原点座標"), _
    Category("B.配置"), Browsable(False)> _
    Public Property Location() As PointF
        Get
            Return mfield_location
        End Get
        Set(ByVal value As PointF)
            mfield_location = value
        End Set
    End Property

    ''' <summary>
    ''' フィールドの横座標を取得・設定
    ''' </summary>
    <Description("フィールドの横座標"), _
    Category("B.配置"), _
    XmlIgnore(), _
    PropertyDisplayName("原点座標(横)")> _
    Public Property X() As Single
        Get
            ' Rounded to one decimal for display only; the stored value keeps full precision, so a
            ' stored 12.34 reads as 12.3.
            Return CType(System.Math.Round(mfield_location.X, 1), Single)
        End Get
        Set(ByVal value As Single)
            mfield_location.X = value
        End Set
    End Property
    ''' <summary>
    ''' フィールドの縦座標を取得・設定
    ''' </summary>
    <Description("フィールドの縦座標"), _
    Category("B.配置"), _
    XmlIgnore(), _
    PropertyDisplayName("原点座標(縦)")> _
    Public Property Y() As Single
        Get
            Return CType(System.Math.Round(mfield_location.Y, 1), Single)
        End Get
        Set(ByVal value As Single)
            mfield_location.Y = value
        End Set
    End Property


    ''' <summary>
    ''' フィールドのサイズを取得・設定
    ''' </summary>
    <Description("フィールドのサイズ"), _
    Category("B.配置"), Browsable(False)> _
    Public Property Size() As SizeF
        Get
            Return mfield_size
        End Get
        Set(ByVal value As SizeF)
            mfield_size = value
        End Set
    End Property
    ''' <summary>
    ''' フィールドの横のサイズを取得・設定(mm)
    ''' </summary>
    <Description("フィールドの幅(mm)"), _
    Category("B.配置"), _
    Browsable(True), _
    XmlIgnore(), _
    PropertyDisplayName("幅(mm)"), _
    PropertySortOrder(1)> _
    Public Property Width() As Single
        Get
            Return CType(System.Math.Round(mfield_size.Width, 1), Single)
        End Get
        Set(ByVal value As Single)
            ' Negative values are ignored without error. Zero is accepted, and field_draw_block
            ' treats a zero width as a cue to derive it from the height.
            If value >= 0.0F Then mfield_size.Width = value
        End Set
    End Property
    ''' <summary>
    ''' フィールドの縦のサイズを取得・設定(mm)
    ''' </summary>
    <Description("フィールドの高さ(mm)"), _
    Category("B.配置"), _
    Browsable(True), _
    XmlIgnore(), _
    PropertyDisplayName("高さ(mm)")> _
            Public Property Height() As Single
        Get
            Return CType(System.Math.Round(mfield_size.Height, 1), Single)
        End Get
        Set(ByVal value As Single)
            If value >= 0.0F Then mfield_size.Height = value
        End Set
    End Property


    ''' <summary>
    ''' フィールドの回転を取得・設定(degree)
    ''' </summary>
    <Description("フィールドの回転角度(0～360度)"), _
    Category("B.配置"), _
        PropertyDisplayName("回転角度")> _
        Public Property Angle() As Single
        Get
            Return mangle
        End Get
        Set(ByVal value As Single)
            mangle = value
        End Set
    End Property
    ''' <summary>
    ''' フィールドの回転方向を取得・設定(0,1,2,3)
    ''' </summary>
    <Description("フィールドの回転(0,1,2,3プリンター互換)"), _
    Category("B.配置"), _
        PropertyDisplayName("回転方向")> _
        Public Property Direction() As Integer
        Get
            '0=0
            '1=270
            '2=180
            '3=90

            Dim val As Integer = -1
            ' Only exact matches count; any other angle, such as 45 or −90, returns −1.
            Dim f As Single = mangle
            If f = 0.0F Then
                val = 0
            ElseIf f = 90.0F Then
                val = 3
            ElseIf f = 180.0F Then
                val = 2
            ElseIf f = 270.0F Then
                val = 1
            End If
            Return val
        End Get
        Set(ByVal value As Integer)
            ' Values other than 0–3 leave the angle unchanged.
            Select Case value
                Case 0
                    mangle = 0.0F
                Case 1
                    mangle = 270.0F
                Case 2
                    mangle = 180.0F
                Case 3
                    mangle = 90.0F
            End Select


        End Set
    End Property

    <Description("パターンの範囲をはみ出すかどうかの検査有無"), _
    Category("B.配置"), _
    PropertyDisplayName("範囲外検査"), _
    TypeConverter(GetType(clsBooleanTextConverter)), _
    BooleanText("する", "しない")> _
        Public Property AreaCheck() As Boolean
        Get
            ' Read by Draw to decide whether to test top-level fields against the face size.
            Return mover
        End Get
        Set(ByVal value As Boolean)
            mover = value
        End Set
    End Property

#End Region
#Region "[C].表示"
    ''' <summary>
    ''' フィールドの表示ステータスを取得・設定
    ''' </summary>
    <Category("C.表示"), _
    PropertyDisplayName("表示"), _
    TypeConverter(GetType(clsBooleanTextConverter)), _
    BooleanText("する", "しない"), _
    Description("表示")> _
    Public Property Visible() As Boolean
        Get
            Return mvisible
        End Get
        Set(ByVal value As Boolean)
            mvisible = value
        End Set
    End Property

    ''' <summary>
    ''' フィールドの描画色を取得・設定
    ''' </summary>
    <System.ComponentModel.Description("フィールドの描画色"), _
    PropertyDisplayName("色１"), _
    System.ComponentModel.Category("C.表示"), _
    Xml.Serialization.XmlIgnore()> _
    Public Property ForeColor() As Color
        Get
            Return mfore_color
        End Get
        Set(ByVal value As Color)
            mfore_color = value
        End Set
    End Property
    ''' <summary>
    ''' フィールドの副描画色を取得・設定
    ''' </summary>
    <System.ComponentModel.Description("フィールドの副描画色"), _
    PropertyDisplayName("色２"), _
    System.ComponentModel.Category("C.表示"), _
    Xml.Serialization.XmlIgnore()> _
    Public Property ForeColor2() As Color
        Get
            Return mfore_color2
        End Get
        Set(ByVal value As Color)
            mfore_color2 = value
        End Set
    End Property

    ''' <summary>
    ''' フィールドの背景色を取得・設定
    ''' </summary>
    <Description("フィールドの背景色"), _
    PropertyDisplayName("背景色"), _
    Category("C.表示"), _
    Xml.Serialization.XmlIgnore()> _
    Public Property BackColor() As Color
        Get
            Return mback_color
        End Get
        Set(ByVal value As Color)
            mback_color = value
        End Set
    End Property

    ''' <summary>
    ''' フィールドの塗りつぶし色を取得・設定
    ''' </summary>
    <Description("フィールドの塗りつぶし色"), _
    PropertyDisplayName("塗りつぶし色"), _
    Category("C.表示"), _
    Xml.Serialization.XmlIgnore()> _
    Public Property FillColor() As Color
        Get
            Return mfill_color
        End Get
        Set(ByVal value As Color)
            mfill_color = value
        End Set
    End Property

    ''' <summary>
    ''' フィールドの不透明度を取得・設定
    ''' </summary>
    <Description("不透明度(0～100%)"), _
    PropertyDisplayName("不透明度"), _
    Category("C.表示")> _
    Public Property Opacity() As Integer
        Get
            ' Not clamped here. draw_bitmap_buffer applies value/100 as alpha only when the value
            ' is below 100.
            Return mopacity
        End Get
        Set(ByVal value As Integer)
            mopacity = value
        End Set
    End Property

#End Region

End Class
End Namespace
