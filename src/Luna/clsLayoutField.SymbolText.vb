' Supplies the editable properties and drawing code for two kinds of layout field: synthetic
' symbols and text. A synthetic-symbol field is drawn as a boxed, centred caption rather than a
' real symbol. field_draw_syntheticsymbol reuses the cached bitmap in mbitmap_buffer, or has
' draw_syntheticsymbol_text render a fresh one that is rotated and sized through calculate_rotate
' and marea_o. It then draws that bitmap with the background colour keyed out and the opacity
' applied. On the text side, pre_process_text turns mtext_string into the string that is
' displayed, and when columns are set it also fills mtext_matrix. TextMatrixString, ToDataTable
' and FromDataTable convert that matrix to and from tab-separated text and a DataTable.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports LunaLib.Win32.Util
Imports System.Drawing.Printing
Imports LunaLib.JigCor
Imports System.Text
Imports System.Xml.Serialization


Namespace Luna
Partial Public Class clsLayoutField
    Implements IDisposable

#Region "共通データ・プロパティー"

#End Region

#Region "シンボル用"

#End Region

#Region "合成シンボル用"

    ''' <summary>
    ''' Auto-implemented, like the other synthetic-symbol settings below: the range in the
    ''' description is not checked here, so any Integer is stored.
    ''' </summary>
    <Description("1～99で指定(CC-C)"), _
    TargetFieldType(enFieldType.SyntheticSymbol), _
    PropertyDisplayName("カラム数"), _
     Category("種別 合成シンボル"), _
     DefaultValue(GetType(Integer), "1")> _
     Public Property SyntheticSymbolColumn() As Integer


    ''' <summary>
    ''' Given in millimetres; draw_syntheticsymbol_text converts it with ScaleYtoPixel and uses it
    ''' as the bitmap height whenever mscaled_size has no height.
    ''' </summary>
    <PropertyDisplayName("バーコードの高さ"), Category("種別 合成シンボル"), DefaultValue(GetType(Single), "10"), _
    Description("バーコードの高さを指定(0～99mm)"), _
    TargetFieldType(enFieldType.SyntheticSymbol)> _
    Public Property SyntheticSymbolHeight() As Single

    <Category("種別 合成シンボル"), DefaultValue(GetType(Integer), "2"), _
    Description("2次元シンボルのモジュール横ドット数を指定(2～)"), _
    TargetFieldType(enFieldType.SyntheticSymbol), _
    PropertyDisplayName("横のドット数")> _
    Public Property SyntheticSymbolDotW() As Integer


    <PropertyDisplayName("縦のドット数"), _
    Category("種別 合成シンボル"), DefaultValue(GetType(Integer), "6"), _
    Description("2次元シンボルのモジュール縦のドット数を指定(横の倍数で指定) CC-A,CC-B(4～)、CC-C(6～)"), _
    TargetFieldType(enFieldType.SyntheticSymbol)> _
    Public Property SyntheticSymbolDotH() As Integer

    <PropertyDisplayName("セパレーターの高さ"), _
    Description("セパレーターパターンの高さをモジュール数で指定(1～)"), Category("種別 合成シンボル"), DefaultValue(GetType(Integer), "1"), _
    TargetFieldType(enFieldType.SyntheticSymbol)> _
    Public Property SyntheticSymbolSeparatorH() As Integer

    <PropertyDisplayName("データ桁数"), DefaultValue(GetType(Integer), "0"), Category("種別 合成シンボル"), Description("～236"), TargetFieldType(enFieldType.SyntheticSymbol)> _
    Public Property SyntheticSymbolLength() As Integer

    ''' <summary>
    ''' Maps the synthetic-symbol type to another numbering. Type1 returns its own integer value,
    ''' Type2 gives 1 and Type3 gives 2. Every other member gives its own value minus one, so a
    ''' member whose value is 5 yields 4.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property SyntheticSymbolTypeBLP() As Integer
        Get
            ' Holds the enum's integer value, which the Type1 and Else branches return directly or
            ' shifted.
            Dim i As Integer = SyntheticSymbolType
            Select Case SyntheticSymbolType
                Case enFieldSyntheticSymbolType.Type1
                    Return i

                Case enFieldSyntheticSymbolType.Type2
                    Return 1

                Case enFieldSyntheticSymbolType.Type3
                    Return 2

                Case Else
                    Return i - 1
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns False when nothing could be rendered, and in that case nothing is drawn onto g.
    ''' </summary>
    Private Function field_draw_syntheticsymbol(ByVal g As Graphics) As Boolean
        Dim ret As Boolean = False
        ' The cached bitmap is reused only when one exists and the text bit of mdraw_flag is
        ' clear; otherwise the caption bitmap is rebuilt first.
        If mbitmap_buffer IsNot Nothing AndAlso (mdraw_flag And enDrawFlag.text) = 0 Then
            ret = True
        Else
            ret = draw_syntheticsymbol_text(g)
        End If

        If ret Then
            Dim attr As ImageAttributes
            Dim dest() As Point
            ' The source covers the whole buffer, which draw_syntheticsymbol_text allocates at
            ' exactly marea_o's size, so the image maps one to one.
            Dim src As New Rectangle(0, 0, marea_o.Width, marea_o.Height)
            Dim cm As ColorMatrix

            ' Three-point destination (upper-left, upper-right, lower-left) describing the
            ' axis-aligned marea_o, so the bitmap is placed without skew or scaling.
            dest = New Point() {marea_o.Location, New Point(marea_o.Right, marea_o.Top), New Point(marea_o.Left, marea_o.Bottom)}
            attr = New ImageAttributes
            ' Low and high keys are the same colour, so only pixels exactly equal to RawBackColor
            ' become transparent; this removes the background that the buffer was cleared with.
            attr.SetColorKey(RawBackColor, RawBackColor)
            ' mopacity is a percentage. VB's / is floating-point division, so an opacity of 40
            ' scales every pixel's alpha by 0.4, while 100 or more leaves the image opaque.
            If mopacity < 100 Then
                ' A new ColorMatrix is the identity, so setting Matrix33 changes alpha only.
                cm = New ColorMatrix
                cm.Matrix33 = mopacity / 100
                attr.SetColorMatrix(cm)
            End If
            g.DrawImage(mbitmap_buffer, dest, src, GraphicsUnit.Pixel, attr)
            attr.Dispose()
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Renders three centred lines into a new mbitmap_buffer: the field type's display name, the
    ''' synthetic-symbol type's display name, and SyntheticSymbolText. Returns False if the font or
    ''' bitmap cannot be created, or if the size works out to be empty.
    ''' </summary>
    Private Function draw_syntheticsymbol_text(ByVal g As Graphics) As Boolean
        Dim ret As Boolean = False
        Dim fnt As Font = Nothing
        ' The caption font is fixed at 2 mm high, independent of FontSize.
        Dim font_mm As Single = 2

        Try
            ' If the Font constructor throws, the method returns False before touching the
            ' existing buffer.
            fnt = New Font(FontName, ScaleYtoPixel(font_mm), Drawing.FontStyle.Regular, GraphicsUnit.Pixel)
        Catch ex As Exception
            Return False
        End Try

        ' With a fixed width the caption wraps to it. With no width it is measured against the
        ' draw bounds on one unwrapped line, and the measured width becomes the box width.
        Dim wrap_width As Integer = mscaled_size.Width
        Dim sf As New StringFormat(StringFormatFlags.MeasureTrailingSpaces)
        Dim caption As String = EnumDisplayNameAttribute.GetDisplayName(GetType(enFieldType), Type) & vbCrLf & _
            EnumDisplayNameAttribute.GetDisplayName(GetType(enFieldSyntheticSymbolType), SyntheticSymbolType) & vbCrLf & _
            SyntheticSymbolText

        If wrap_width = 0 Then
            wrap_width = mdraw_bounds.Width
            sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.NoWrap
        End If
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center

        Dim measured As SizeF = g.MeasureString(caption, fnt, wrap_width, sf)
        Dim sz As Size = mscaled_size
        ' Fallback width, for example a measured width of 83.6 gives CInt = 84 pixels.
        If sz.Width = 0 Then sz.Width = CInt(measured.Width)
        If sz.Height = 0 Then sz.Height = CInt(ScaleYtoPixel(SyntheticSymbolHeight))

        ' Size.IsEmpty is true only when both dimensions are zero; then ret stays False and the
        ' old bitmap is kept.
        If Not sz.IsEmpty Then
            Dim org As New Point(0, 0)
            ' Given the unrotated size, a centre pivot of (0.5, 0.5) and a left-top origin.
            ' Afterwards org is used as the translation inside the bitmap and marea_o as the
            ' bitmap's size and position, so this call must come before the allocation.
            calculate_rotate(org, sz, New PointF(0.5F, 0.5F), enDrawOrgin.orgLeftTop)

            ' The old bitmap is released before the new one is allocated; if allocation then
            ' fails, mbitmap_buffer stays Nothing.
            If mbitmap_buffer IsNot Nothing Then
                mbitmap_buffer.Dispose()
                mbitmap_buffer = Nothing
            End If

            Try
                mbitmap_buffer = New Bitmap(marea_o.Width, marea_o.Height)
            Catch ex As Exception
                fnt.Dispose()
                Return False
            End Try

            Using gb As Graphics = Graphics.FromImage(mbitmap_buffer)
                gb.ResetTransform()
                ' Clearing to RawBackColor makes the uncovered corners of a rotated box match the
                ' colour key applied in field_draw_syntheticsymbol.
                gb.Clear(RawBackColor)
                ' Translating before rotating makes the box, drawn from (0,0), turn about org
                ' inside the bitmap.
                gb.TranslateTransform(org.X, org.Y)
                gb.RotateTransform(mangle)
                gb.ScaleTransform(1, 1)
                ' Copies the target's smoothing and text hints so the buffered caption looks like
                ' direct drawing on g.
                gb.SmoothingMode = g.SmoothingMode
                gb.TextRenderingHint = g.TextRenderingHint

                Dim rect As New Rectangle(0, 0, sz.Width, sz.Height)
                ' The fill and the frame are each skipped when their colour is Color.Transparent.
                If mfill_color <> Color.Transparent Then
                    Using fill_brush As New SolidBrush(mfill_color)
                        gb.FillRectangle(fill_brush, rect)
                    End Using
                End If
                If mfore_color2 <> Color.Transparent Then
                    Using frame_pen As New Pen(mfore_color2, 1)
                        gb.DrawRectangle(frame_pen, rect)
                    End Using
                End If
                Using text_brush As New SolidBrush(RawForeColor())
                    ' The same StringFormat used for measuring centres the caption both ways
                    ' inside the box.
                    gb.DrawString(caption, fnt, text_brush, rect, sf)
                End Using
            End Using
            ret = True
        End If

        If fnt IsNot Nothing Then fnt.Dispose()
        Return ret
    End Function
#End Region

#Region "文字用"


    '表組罫線



    <PropertyDisplayName("内容"), Description("文字表示の内容"), _
    Editor(GetType(clsTextEditor), GetType(Drawing.Design.UITypeEditor)), _
    Category("種別 文字"), _
    TargetFieldType(enFieldType.Text)> _
    Public Property Text() As String
        Get
            Return mtext_string
        End Get

        Set(ByVal Value As String)
            ' Stores the raw text and then calls TextUpdate with it; FromDataTable writes
            ' mtext_string directly and bypasses this setter.
            mtext_string = Value
            TextUpdate(Value)
        End Set
    End Property

    <PropertyDisplayName("副種別"), Description("文字フィールドの副種別"), TargetFieldType(enFieldType.Text), Browsable(False), Category("種別 文字")> _
    Public Property TextType() As enFieldTextType
        Get
            Return mtext_type
        End Get
        Set(ByVal Value As enFieldTextType)
            mtext_type = Value
        End Set
    End Property

    <PropertyDisplayName("フォント名"), Description("フォント名"), TargetFieldType(enFieldType.Text), Category("種別 文字"), _
    TypeConverter(GetType(clsFontNameConverter))> _
    Public Property FontName() As String
        Get
            Return mfont_name
        End Get
        Set(ByVal Value As String)
            mfont_name = Value
        End Set
    End Property

    <Description("フォントサイズ(W,H mm)"), Category("種別 文字"), Browsable(False)> _
    Public Property FontSize() As SizeF
        Get
            Return mfont_size
        End Get
        Set(ByVal Value As SizeF)
            mfont_size = Value
        End Set
    End Property

    <XmlIgnore()> _
    <Description("フォントの幅(mm)"), _
    Category("種別 文字"), _
    PropertyDisplayName("フォント幅　(mm)"), _
    TargetFieldType(enFieldType.Text)> _
    Public Property FontWidth() As Single
        Get
            ' Reads are rounded to one decimal while the setter stores the exact value, so storing
            ' 2.46 reads back as 2.5.
            Return Math.Round(mfont_size.Width, 1)
        End Get
        Set(ByVal Value As Single)
            mfont_size.Width = Value
        End Set
    End Property

    <PropertyDisplayName("フォント高さ(mm)"), Category("種別 文字")> _
    <XmlIgnore()> _
    <Description("フォントの高さ(mm)")> _
    <TargetFieldType(enFieldType.Text)> _
    Public Property FontHeight() As Single
        Get
            Return Math.Round(mfont_size.Height, 1)
        End Get
        Set(ByVal Value As Single)
            mfont_size.Height = Value
        End Set
    End Property

    <XmlIgnore()> _
    <Category("種別 文字")> _
    <Description("ポイント指定によるフォントサイズ")> _
    <TargetFieldType(enFieldType.Text)> _
    <PropertyDisplayName("フォントポイント")> _
    Public ReadOnly Property FontSizePoint() As Single
        Get
            ' Converts the height from millimetres to points (mm / 25.4 × 72); for example, 3.5 mm
            ' gives 9.92, shown as 9.9.
            Return Math.Round(mfont_size.Height * 72 / 25.4, 1)
        End Get
    End Property


    <Description("フォントスタイル"), Category("種別 文字"), TargetFieldType(enFieldType.Text), PropertyDisplayName("フォントスタイル")> _
    Public Property FontStyle() As FontStyle
        Get
            Return mfont_style
        End Get
        Set(ByVal Value As FontStyle)
            mfont_style = Value
        End Set
    End Property


    <Description("文字ごとに付加する間隔（文字ピッチが 0 のとき有効）"), TargetFieldType(enFieldType.Text), Category("種別 文字"), PropertyDisplayName("文字間隔(mm)")> _
    Public Property TextCharGap() As Single
        Get
            Return mtext_chargap
        End Get

        Set(ByVal Value As Single)
            mtext_chargap = Value
        End Set
    End Property

    <Description("行送りの量(0～)を指定し、行の高さを固定（行間隔より優先）"), _
    PropertyDisplayName("行ピッチ(mm)"), Category("種別 文字"), TargetFieldType(enFieldType.Text)> _
    Public Property TextLineHeight() As Single
        Get
            Return mtext_lineheight
        End Get

        Set(ByVal Value As Single)
            ' Negative values are ignored and the previous value is kept; 0 is accepted.
            If Value >= 0 Then mtext_lineheight = Value
        End Set
    End Property

    <PropertyDisplayName("行間隔(mm)"), TargetFieldType(enFieldType.Text), Category("種別 文字"), Description("行ごとに付加する間隔（行ピッチが 0 のとき有効）")> _
    Public Property TextLineGap() As Single
        Get
            Return mtext_linegap
        End Get

        Set(ByVal Value As Single)
            mtext_linegap = Value
        End Set
    End Property


    <Browsable(False)> _
    <Category("種別 文字"), TargetFieldType(enFieldType.Text), PropertyDisplayName("字組"), Description("文字組方向")> _
    Public Property TextDirection() As enTextDirection
        Get
            Return Me.mtext_direction
        End Get
        Set(ByVal Value As enTextDirection)
            Me.mtext_direction = Value
        End Set
    End Property

    <Category("種別 文字"), TargetFieldType(enFieldType.Text), PropertyDisplayName("揃え"), Description("文字揃え方法")> _
    Public Property TextAlignment() As clsLayoutFormat.enAlignment
        Get
            Return mtext_alignment
        End Get
        Set(ByVal Value As clsLayoutFormat.enAlignment)
            mtext_alignment = Value
        End Set
    End Property

    <Category("種別 文字"), Description("テキスト書式"), TargetFieldType(enFieldType.Text), PropertyDisplayName("書式")> _
    Public Property TextFormat() As clsLayoutFormat.enFormat
        Get
            Return mtext_format
        End Get

        Set(ByVal Value As clsLayoutFormat.enFormat)
            mtext_format = Value
        End Set
    End Property


    <Category("種別 文字"), TargetFieldType(enFieldType.Text), PropertyDisplayName("書式(カスタム)"), Description("テキスト書式(カスタム)")> _
    Public Property TextFormatCustom() As String
        Get
            Return mtext_format_custom
        End Get
        Set(ByVal Value As String)
            mtext_format_custom = Value
        End Set
    End Property

    <Description("テキスト書式(旧互換)"), TargetFieldType(enFieldType.Text), PropertyDisplayName("書式(旧仕様)"), Category("種別 文字")> _
    Public Property TextFormatOld() As String
        Get
            Return mtext_format_vb6
        End Get
        Set(ByVal Value As String)
            mtext_format_vb6 = Value
        End Set
    End Property

    <PropertyDisplayName("文字変換"), Category("種別 文字"), TargetFieldType(enFieldType.Text), Description("文字の変換（全角、半角等）")> _
    Public Property TextConvert() As clsLayoutFormat.enTextConvert
        Get
            Return mtext_convert
        End Get

        Set(ByVal Value As clsLayoutFormat.enTextConvert)
            mtext_convert = Value
        End Set
    End Property


    <Category("種別 文字"), TargetFieldType(enFieldType.Text), Description("テキストの前後の空白を取り除きます"), PropertyDisplayName("前後空白を除外"), _
    TypeConverter(GetType(clsBooleanTextConverter))> _
    <clsBooleanTextConverter("する", "しない")> _
    Public Property TextTrim() As Boolean
        Get
            Return mtext_trim
        End Get
        Set(ByVal Value As Boolean)
            mtext_trim = Value
        End Set
    End Property

    <Description("\n \t を制御コードに変換"), TargetFieldType(enFieldType.Text), PropertyDisplayName("制御文字変換"), Category("種別 文字"), _
    TypeConverter(GetType(clsBooleanTextConverter))> _
    <clsBooleanTextConverter("する", "しない")> _
    Public Property TextEscape() As Boolean
        Get
            Return mtext_escape
        End Get
        Set(ByVal Value As Boolean)
            mtext_escape = Value
        End Set
    End Property

    <Category("種別 文字"), PropertyDisplayName("文字サイズ調整"), TargetFieldType(enFieldType.Text), Description("範囲に合わせて文字のサイズを自動調整します")> _
     Public Property TextAutosize() As enTextAutosize
        Get
            Return mtext_autosize
        End Get
        Set(ByVal Value As enTextAutosize)
            mtext_autosize = Value
        End Set
    End Property

    ''' <summary>
    ''' Auto-implemented; the percentage and lower limit below are stored without range checks.
    ''' </summary>
    <PropertyDisplayName("縮小率%"), DefaultValue(GetType(Single), "95"), TargetFieldType(enFieldType.Text), Category("種別 文字"), Description("文字サイズ自動調整時の縮小率(～99%")> _
    Public Property TextAutosizeScaleValue() As Single

    <Description("文字サイズ自動調整時の縮小ポイント数下限値"), DefaultValue(GetType(Single), "3.0"), TargetFieldType(enFieldType.Text), PropertyDisplayName("縮小下限ポイント"), Category("種別 文字")> _
    Public Property TextAutosizeLimitPoint() As Single

    <XmlIgnore()> _
    <[ReadOnly](True), Description("文字サイズ自動調整時の計算結果"), TargetFieldType(enFieldType.Text), PropertyDisplayName("縮小結果ポイント"), Category("種別 文字")> _
    Public Property TextAutosizeScaledPoint() As Single

    <TargetFieldType(enFieldType.Text), PropertyDisplayName("カラム数"), Category("種別 文字"), Description("TAB区切りカラム数")> _
    Public Property TextColumn() As Integer
        Get
            Return mtext_column
        End Get
        Set(ByVal Value As Integer)
            mtext_column = Value
        End Set
    End Property

    <TargetFieldType(enFieldType.Text), PropertyDisplayName("カラム書式"), Category("種別 文字"), Description("カラムごとの書式"), _
    TypeConverter(GetType(cls_text_tabformat_converter))> _
    Public Property TabFormat() As clsLayoutFormat()
        Get
            ' Every read first calls the shared clsLayoutFormat.InitialFont with this field's font
            ' name and size, so reading the property has that side effect.
            Luna.clsLayoutFormat.InitialFont(mfont_name, mfont_size)
            Return mtext_tabs_format
        End Get
        Set(ByVal Value As clsLayoutFormat())
            ' An empty array is stored as Nothing, so tab_stops_pixel only ever sees Nothing or a
            ' non-empty array.
            If Value IsNot Nothing AndAlso Value.Length = 0 Then
                mtext_tabs_format = Nothing
            Else
                mtext_tabs_format = Value
            End If
        End Set
    End Property

    <Category("種別 文字"), PropertyDisplayName("カラム囲み罫線"), _
    TypeConverter(GetType(clsBooleanTextConverter)), _
    TargetFieldType(enFieldType.Text), Description("複数カラムの文字列を罫線で囲む"), _
    clsBooleanTextConverter("あり", "なし")> _
    Public Property TextGridLine() As Boolean
        Get
            Return mtext_grid_line
        End Get
        Set(ByVal Value As Boolean)
            mtext_grid_line = Value
        End Set
    End Property

    <PropertyDisplayName("罫線線幅(mm)"), Description("カラム囲み罫線の太さ(mm)"), TargetFieldType(enFieldType.Text)> _
    <Category("種別 文字")> Public Property TextGridBold() As Single
        Get
            Return mtext_grid_bold
        End Get
        Set(ByVal Value As Single)
            mtext_grid_bold = Value
        End Set
    End Property


    <Category("種別 文字"), Description("GDIを使用して文字を描画"), _
    clsBooleanTextConverter("する", "しない"), TargetFieldType(enFieldType.Text), PropertyDisplayName("GDI描画"), _
    TypeConverter(GetType(clsBooleanTextConverter))> _
    Public Property TextDrawGdi() As Boolean
        Get
            Return mtext_draw_gdi
        End Get
        Set(ByVal Value As Boolean)
            mtext_draw_gdi = Value
        End Set
    End Property


    <PropertyDisplayName("禁則処理"), Description("禁則処理の方法を選択（機能制限あり）"), TargetFieldType(enFieldType.Text), Category("種別_文字 禁則")> _
    Public Property TextKinsokuType() As clsKinsoku.enKinsokuType
        Get
            Return mtext_kinsoku_type
        End Get
        Set(ByVal Value As clsKinsoku.enKinsokuType)
            mtext_kinsoku_type = Value
        End Set
    End Property

    <Category("種別_文字 禁則"), Description("カスタム禁則で行頭禁則対象とする文字を指定"), TargetFieldType(enFieldType.Text), PropertyDisplayName("行頭禁則文字")> _
    Public Property TextKinsokuHeader() As String
        Get
            Return mtext_kinsoku_header
        End Get
        Set(ByVal Value As String)
            mtext_kinsoku_header = Value
        End Set
    End Property

    <Description("カスタム禁則で行末禁則対象とする文字を指定"), TargetFieldType(enFieldType.Text), Category("種別_文字 禁則"), PropertyDisplayName("行末禁則文字")> _
    Public Property TextKinsokuTrailer() As String
        Get
            Return mtext_kinsoku_trailer
        End Get
        Set(ByVal Value As String)
            mtext_kinsoku_trailer = Value
        End Set
    End Property

    <TargetFieldType(enFieldType.Text), Category("種別_文字 禁則"), Description("カスタム禁則でぶら下げ対象とする文字を指定"), PropertyDisplayName("ぶら下げ可能文字")> _
    Public Property TextKinsokuOverTrail() As String
        Get
            Return mtext_kinsoku_overtrail
        End Get
        Set(ByVal Value As String)
            mtext_kinsoku_overtrail = Value
        End Set
    End Property

    <Category("種別_文字 箇条書き"), Description("箇条書きで段下げする対象の先頭文字を指定"), PropertyDisplayName("箇条書き文字"), TargetFieldType(enFieldType.Text)> _
    Public Property TextItemizeHeader() As String
        Get
            Return mtext_itemize_header
        End Get
        Set(ByVal Value As String)
            mtext_itemize_header = Value
        End Set
    End Property

    <Category("種別_文字 2つ折り"), Description("内容を２つ折り位置に合わせて配置する"), _
    TargetFieldType(enFieldType.Text), clsBooleanTextConverter("する", "しない"), PropertyDisplayName("２つ折り処理"), DefaultValue(GetType(Boolean), "False"), _
    TypeConverter(GetType(clsBooleanTextConverter))> _
    Public Property TextKinsokuFold() As Boolean

    <Category("種別_文字 2つ折り"), Description("改行を優先して分離する"), _
    TargetFieldType(enFieldType.Text), clsBooleanTextConverter("する", "しない"), PropertyDisplayName("改行優先"), DefaultValue(GetType(Boolean), "False"), _
    TypeConverter(GetType(clsBooleanTextConverter))> _
    Public Property TextKinsokuFoldCrLf() As Boolean

    <PropertyDisplayName("文字枠表示"), Description("文字ごとに枠を表示"), Browsable(False), XmlIgnore(), TargetFieldType(enFieldType.Text), Category("種別 文字")> Public Property CharRect() As Boolean
        Get
            Return mtext_rectangle
        End Get

        Set(ByVal Value As Boolean)
            mtext_rectangle = Value
        End Set
    End Property

    ''' <summary>
    ''' Besides returning the processed string, this rebuilds mtext_matrix when columns are set.
    ''' </summary>
    Public Function PreProcessedText() As String
        Return pre_process_text(mtext_string)
    End Function

    ''' <summary>
    ''' 描画する文字列を作る: 制御文字変換(\n \t)、書式、文字変換、前後空白除去。カラム指定のときは元の文字列から表(mtext_matrix)も作る。
    ''' </summary>
    Private Function pre_process_text(ByVal src As String) As String
        ' A Nothing source is treated as an empty string.
        Dim txt As String = If(src, "")
        ' The culture comes from the draw layout and is Nothing when no layout is attached;
        ' formatting and StrConv receive it.
        Dim cu As Globalization.CultureInfo = If(mdraw_layout Is Nothing, Nothing, mdraw_layout.Culture)
        ' The matrix is built from the raw text, before escapes, formats and trimming are applied.
        ' Extra tab fields are dropped and missing ones stay Nothing: with 3 columns, "a<TAB>b"
        ' gives (a, b, Nothing) and "a<TAB>b<TAB>c<TAB>d" gives (a, b, c).
        If mtext_column > 0 Then
            Dim lines() As String = clsShared.TextSplitCrLf(txt)
            mtext_matrix = New String(lines.Length - 1, mtext_column - 1) {}
            For r As Integer = 0 To lines.Length - 1
                Dim cols() As String = lines(r).Split(vbTab)
                For c As Integer = 0 To Math.Min(cols.Length, mtext_column) - 1
                    mtext_matrix(r, c) = cols(c)
                Next
            Next
        End If
        ' Replaces the two-character sequences backslash-n and backslash-t, not real control
        ' characters.
        If mtext_escape Then txt = txt.Replace("\n", vbCrLf).Replace("\t", vbTab)
        ' A TextFormat other than Empty takes precedence; the VB6-style format string is applied
        ' only when TextFormat is Empty.
        If mtext_format <> clsLayoutFormat.enFormat.Empty Then
            Dim fmt As New clsLayoutFormat
            fmt.TextFormat = mtext_format
            fmt.CustomFormat = mtext_format_custom
            txt = fmt.Format(txt, mtext_column > 0, cu, mparent_label)
        ElseIf mtext_format_vb6.Length > 0 Then
            txt = Microsoft.VisualBasic.Compatibility.VB6.Format(txt, mtext_format_vb6)
        End If
        If mtext_convert <> clsLayoutFormat.enTextConvert.No Then
            ' The enum value is cast directly to VbStrConv; the locale ID is 0 when there is no
            ' culture.
            txt = StrConv(txt, CType(mtext_convert, VbStrConv), If(cu Is Nothing, 0, cu.LCID))
        End If
        ' Trimming comes last, so spaces added by formatting or conversion are removed too.
        If mtext_trim Then txt = txt.Trim
        Return txt
    End Function

    ''' <summary>
    ''' Returns the field's own array rather than a copy, so changes by the caller alter the stored
    ''' matrix.
    ''' </summary>
    Public Function TextMatrix() As String(,)
        Return mtext_matrix
    End Function

    ''' <summary>
    ''' タブ区切り文字列を生成する
    ''' </summary>
    Public Function TextMatrixString(Optional ByVal linesp As String = vbCrLf) As String
        ' Returns Nothing until a matrix exists. Every row, including the last, is followed by
        ' linesp, and Nothing cells add no text: a 2x2 matrix gives "a<TAB>b<CRLF>c<TAB>d<CRLF>".
        If mtext_matrix Is Nothing Then Return Nothing
        Dim sb As New StringBuilder
        For i As Integer = 0 To mtext_matrix.GetUpperBound(0)
            For c As Integer = 0 To mtext_matrix.GetUpperBound(1)
                If c > 0 Then sb.Append(vbTab)
                sb.Append(mtext_matrix(i, c))
            Next
            sb.Append(linesp)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Requires mtext_matrix to exist, and its column count must not exceed mtext_column. Column
    ''' names are taken in order from the tab-separated mimp_itemname, falling back to the 1-based
    ''' position, so "Name" with 3 columns gives Name, 2, 3.
    ''' </summary>
    Public Function ToDataTable() As DataTable
        Dim dt As New DataTable
        Dim items() As String = Me.mimp_itemname.Split(vbTab)
        Dim cname As String
        For col As Integer = 0 To mtext_column - 1
            If col < items.Length Then cname = items(col) Else cname = (col + 1).ToString
            dt.Columns.Add(cname)
        Next

        For row As Integer = 0 To mtext_matrix.GetUpperBound(0)
            Dim dr As DataRow = dt.NewRow
            For col As Integer = 0 To mtext_matrix.GetUpperBound(1)
                dr(col) = mtext_matrix(row, col)
            Next
            dt.Rows.Add(dr)
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Rebuilds both mtext_matrix and mtext_string from the table, dropping trailing blank rows;
    ''' mtext_column is left unchanged.
    ''' </summary>
    Public Sub FromDataTable(ByVal dt As DataTable)
        Dim SB As New System.Text.StringBuilder
        Dim rlast, clast As Integer
        Dim rfirst As Integer = 0

        clast = dt.Columns.Count - 1
        rlast = dt.Rows.Count - 1

        ' Starts at Min(0, rlast): 0 for a non-empty table and -1 for an empty one. Five rows
        ' whose last non-blank row is index 2 keep rows 0 to 2, an all-blank table keeps row 0,
        ' and an empty table yields a zero-row matrix and an empty string.
        Dim toBeLast As Integer = Math.Min(rfirst, rlast)
        For row As Integer = 0 To rlast
            Dim drow As DataRow = dt.Rows(row)
            Dim empty As Boolean = True
            For col As Integer = 0 To clast
                Dim value As String = drow.Item(col).ToString
                ' Cells that contain only spaces count as blank.
                If Trim(value).Length > 0 Then
                    empty = False
                End If
            Next
            If empty = False Then
                toBeLast = row
            End If
        Next
        rlast = toBeLast

        ' The matrix takes the table's column count, which may differ from mtext_column.
        Me.mtext_matrix = New String(rlast, clast) {}
        For row As Integer = rfirst To rlast

            ' Rows are joined by CrLf with no trailing line break, unlike TextMatrixString.
            If row > rfirst Then
                SB.Append(ControlChars.CrLf)
            End If

            Dim drow As DataRow = dt.Rows(row)

            For col As Integer = 0 To clast
                ' DBNull cells convert to an empty string through ToString.
                Dim value As String = drow.ItemArray(col).ToString
                Me.mtext_matrix(row, col) = value

                If col > 0 Then
                    SB.Append(ControlChars.Tab)
                End If

                SB.Append(value)
            Next
        Next

        mtext_string = SB.ToString
    End Sub

    ''' <summary>
    ''' Rebuilds mtext_tabs_pix on each call from every column's TabWidth times the horizontal draw
    ''' scale; for example, a width of 20 at a scale of 3.78 gives 75.6 pixels.
    ''' </summary>
    Private Function tab_stops_pixel() As Single()
        Dim i As Integer
        If Me.mtext_tabs_format IsNot Nothing Then
            ReDim Me.mtext_tabs_pix(mtext_tabs_format.Length - 1)
            For i = 0 To mtext_tabs_format.Length - 1
                mtext_tabs_pix(i) = mtext_tabs_format(i).TabWidth * mdraw_scale.X
            Next
        Else
            ' With no column formats, the result is a zero-length array rather than Nothing.
            ReDim mtext_tabs_pix(-1)
        End If
        Return mtext_tabs_pix
    End Function

#End Region


End Class
End Namespace
