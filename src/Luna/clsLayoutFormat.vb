' Holds the settings for one layout column: width and gap, wrapping, alignment, font, text format
' and word link. It also turns raw field text into display text. Instances are edited in a
' property grid, which takes its categories and display names from the attributes, and
' clsLayoutFormatConverter shows each one there as a one-line summary. Format is the main path: it
' splits the source on CRLF, formats each line by the chosen enFormat with the shared ValText and
' TaxCalculate helpers, and joins the lines again. The shared RectangleAlign, AlignToStringFormat
' and AlignToGridTextAlign map an enAlignment to a drawing offset, a StringFormat or a grid
' alignment. Default font values live in shared state, so InitialFont must run before instances
' are built for those defaults to apply.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic.Compatibility
Namespace Luna
''' <summary>
''' レイアウトフォーマット
''' </summary>
<Serializable(), TypeConverter(GetType(clsLayoutFormatConverter))> _
Public Class clsLayoutFormat

    Private Const CATE_GENERAL As String = "A.全般"
    Private Const CATE_IMPORT As String = "B.差込"
    Private Const CATE_ALIGN As String = "C.配置"
    Private Const CATE_FORMAT As String = "D.書式"
    Private Const CATE_FONT As String = "E.書体"
    Private Const CATE_WORD As String = "F.単語"
    Private Const CATE_ETC As String = "X.その他"

    ''' <summary>テキスト書式</summary>
    <TypeConverter(GetType(EnumDisplayNameConverter))> _
    Public Enum enFormat
        ''' <summary>なし</summary>
        <EnumDisplayName("なし")> Empty = 0

        ''' <summary>通貨</summary>
        <EnumDisplayName("通貨")> Currency = 100
        ''' <summary>カンマ</summary>
        <EnumDisplayName("カンマ")> Comma = 200
        ''' <summary>％変換(0-100=>0-100%)</summary>
        <EnumDisplayName("%(0-100)")> Percent = 300
        ''' <summary>％変換(0.00-1.00=>0.00%-100.00%)</summary>
        <EnumDisplayName("%(0.00-1.00)")> Percent100 = 301
        ''' <summary>日付変換</summary>
        <EnumDisplayName("日付")> DateFormat = 400
        ''' <summary>カスタム数値</summary>
        <EnumDisplayName("カスタム数値")> CustomNumeric = 1000
        ''' <summary>カスタム文字</summary>
        <EnumDisplayName("カスタム文字")> CustomString = 1010
        ''' <summary>カスタム日付</summary>
        <EnumDisplayName("カスタム日付")> CustomDate = 1020
        ''' <summary>消費税追記額表示</summary>
        <EnumDisplayName("カスタム税額")> CustomTax = 1100
    End Enum
    ''' <summary>テキスト変換</summary>
    <TypeConverter(GetType(EnumDisplayNameConverter))> _
    Public Enum enTextConvert
        ''' <summary>なし</summary>
        <EnumDisplayName("なし")> No = 0
        <EnumDisplayName("英小文字→英大文字")> Uppercase = 1
        <EnumDisplayName("英大文字→英小文字")> Lowercase = 2
        <EnumDisplayName("半角化")> Narrow = 8
        <EnumDisplayName("全角化")> Wide = 4
        <EnumDisplayName("ひらがな→カタカナ")> Katakana = 16
        <EnumDisplayName("カタカナ→ひらがな")> Hiragana = 32
        ''' <summary>簡体字→繁体字</summary>
        <EnumDisplayName("簡体字→繁体字")> TraditionalChinese = 512
        ''' <summary>繁体字→簡体字</summary>
        <EnumDisplayName("繁体字→簡体字")> SimplifiedChinese = 256
    End Enum
    ''' <summary>揃え</summary>
    <TypeConverter(GetType(EnumDisplayNameConverter))> _
    Public Enum enAlignment
        ''' <summary>なし</summary>
        <EnumDisplayName("なし")> No = 0
        ''' <summary>左上</summary>
        <EnumDisplayName("左詰・上側")> LeftTop = 1
        ''' <summary>左中</summary>
        <EnumDisplayName("左詰・中央")> LeftCenter = 2
        ''' <summary>左下</summary>
        <EnumDisplayName("左詰・下側")> LeftBottom = 3
        ''' <summary>中上</summary>
        <EnumDisplayName("中央・上側")> CenterTop = 4
        ''' <summary>中中</summary>
        <EnumDisplayName("中央・中央")> CenterCenter = 5
        ''' <summary>中下</summary>
        <EnumDisplayName("中央・下側")> CenterBottom = 6
        ''' <summary>右上</summary>
        <EnumDisplayName("右詰・上側")> RightTop = 7
        ''' <summary>右中</summary>
        <EnumDisplayName("右詰・中央")> RightCenter = 8
        ''' <summary>右下</summary>
        <EnumDisplayName("右詰・下側")> RightBottom = 9
    End Enum

    ''' <summary>フォントの初期値</summary>
    Private Shared initial_font_name As String
    ''' <summary>フォントのデフォルト値</summary>
    Private Shared initial_font_size As System.Drawing.SizeF
    ''' <summary>
    ''' デフォルトフォント設定
    ''' </summary>
    ''' <param name="fname"></param>
    ''' <param name="fsize"></param>
    ''' <remarks></remarks>
    Public Shared Sub InitialFont(ByVal fname As String, ByVal fsize As System.Drawing.SizeF)
        ' These shared values are read only by the constructor, so changing them affects instances
        ' created afterwards and leaves existing ones untouched.
        initial_font_name = fname
        initial_font_size = fsize
    End Sub

    ''' <summary>
    ''' Every string field is set to an empty string so that later calls such as mvb6format.Length
    ''' in Format and the Trim calls in the converter do not see Nothing.
    ''' </summary>
    Public Sub New()
        mcolumn_name = ""
        mimport_name = ""
        ' If InitialFont has not been called, the name falls back to an empty string and the size
        ' stays at an empty SizeF of 0 x 0.
        mfont_name = If(initial_font_name, "")
        mfont_size = initial_font_size
        mcustom = ""
        mvb6format = ""
        mword_name = ""
        mword_code = ""
    End Sub

#Region "全般"
    ''' <summary>カラムの名称</summary>
    Private mcolumn_name As String
    ''' <summary>
    ''' カラムの名称
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("A.全般")> _
    <Description("カラムの注釈")> _
    <PropertyDisplayName("カラム名")> _
    Public Property Name() As String
        Get
            Return mcolumn_name
        End Get
        Set(ByVal Value As String)
            mcolumn_name = Value
        End Set
    End Property
#End Region

#Region "差込"
    ''' <summary>差込項目名</summary>
    Private mimport_name As String
    ''' <summary>
    ''' 差込フィールド名
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("B.差込")> _
    <Description("差込データの項目名")> _
    <PropertyDisplayName("項目名")> _
    <Editor(GetType(clsTextEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property ImportName() As String
        Get
            Return mimport_name
        End Get
        Set(ByVal Value As String)
            mimport_name = Value
        End Set
    End Property
#End Region

#Region "配置"
    ''' <summary>カラムの幅(mm)</summary>
    Private mwidth As Single
    ''' <summary>
    ''' テキストタブの幅(mm)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("C.配置"), Description("カラムの幅(mm)"), PropertyDisplayName("カラム幅")> _
    Public Property TabWidth() As Single
        Get
            Return mwidth
        End Get
        Set(ByVal Value As Single)
            ' Negative widths are ignored silently and the previous width is kept, so a width is
            ' never below zero; TabGap below has no such check and accepts negative gaps.
            If Value >= 0 Then
                mwidth = Value
            End If
        End Set
    End Property
    ''' <summary>カラム間の空き</summary>
    Private mgap As Single
    ''' <summary>
    ''' カラム間の空き(mm)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("C.配置"), Description("カラムの後ろの余白(mm)"), PropertyDisplayName("カラム間隔")> _
    Public Property TabGap() As Single
        Get
            Return mgap
        End Get
        Set(ByVal Value As Single)
            mgap = Value
        End Set
    End Property
    ''' <summary>真なときタブの幅を超えた場合最後の空白文字位置で改行する</summary>
    Private mauto_wrap As Boolean
    ''' <summary>
    ''' タブの幅にて自動改行する
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <TypeConverter(GetType(clsBooleanTextConverter)), PropertyDisplayName("行折返し"), Description("カラムの幅を超えたとき折り返す"), BooleanText("する", "しない"), Category("D.書式")> _
    Public Property TextAutoWrap() As Boolean
        Get
            Return mauto_wrap
        End Get
        Set(ByVal Value As Boolean)
            mauto_wrap = Value
        End Set
    End Property
    ''' <summary>文字揃え方法</summary>
    Private malignment As enAlignment
    ''' <summary>
    ''' 文字揃え方法
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <PropertyDisplayName("揃え"), Description("文字揃え方法"), Category("D.書式")> _
    Public Property TextAlignment() As enAlignment
        Get
            Return malignment
        End Get
        Set(ByVal Value As enAlignment)
            malignment = Value
        End Set
    End Property
#End Region

#Region "書体"
    ''' <summary>フォント名</summary>
    Private mfont_name As String
    ''' <summary>
    ''' フォント名
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <PropertyDisplayName("フォント名"), Category("E.書体"), TypeConverter(GetType(clsFontNameConverter)), _
    Description("フォント名")> _
    Public Property FontName() As String
        Get
            Return mfont_name
        End Get
        Set(ByVal Value As String)
            mfont_name = Value
        End Set
    End Property
    ''' <summary>フォントサイズ</summary>
    Private mfont_size As System.Drawing.SizeF
    ''' <summary>
    ''' フォントサイズ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Description("フォントサイズ(W,H mm)"), Category("E.書体"), Browsable(False)> _
    Public Property FontSize() As System.Drawing.SizeF
        Get
            Return mfont_size
        End Get
        Set(ByVal Value As System.Drawing.SizeF)
            mfont_size = Value
        End Set
    End Property
    ''' <summary>
    ''' フォント幅(mm単位)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <PropertyDisplayName("フォント幅"), Category("E.書体"), Description("フォントの幅(mm)"), XmlIgnore()> _
    Public Property FontWidth() As Single
        Set(ByVal Value As Single)
            ' Setting the width or height changes only that part of mfont_size. Because these two
            ' properties are XmlIgnore, the size is serialised only through FontSize.
            mfont_size.Width = Value
        End Set
        Get
            ' The getter rounds to one decimal place but the setter stores full precision, so a
            ' width of 3.14 reads back as 3.1 while 3.14 is still kept.
            Return CSng(Math.Round(mfont_size.Width, 1))
        End Get
    End Property
    ''' <summary>
    ''' フォント高さ(mm単位)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <PropertyDisplayName("フォント高さ"), Category("E.書体"), Description("フォントの高さ(mm)"), XmlIgnore()> _
    Public Property FontHeight() As Single
        Set(ByVal Value As Single)
            mfont_size.Height = Value
        End Set
        Get
            Return CSng(Math.Round(mfont_size.Height, 1))
        End Get
    End Property
    ''' <summary>
    ''' ポイント指定のフォントサイズ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <PropertyDisplayName("フォントポイント"), Description("ポイント指定によるフォントサイズ"), Category("E.書体"), XmlIgnore()> _
    Public ReadOnly Property FontSizePoint() As Single
        Get
            ' Converts the height in millimetres to points at 72 points per 25.4 mm; for example,
            ' a 5 mm height gives 5 * 72 / 25.4 = 14.17, which is shown as 14.2.
            Return CSng(Math.Round(mfont_size.Height * 72 / 25.4, 1))
        End Get
    End Property
    ''' <summary>フォントスタイル</summary>
    Private mfont_style As FontStyle
    ''' <summary>
    ''' フォントスタイル
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <PropertyDisplayName("フォントスタイル"), Description("フォントスタイル"), Category("E.書体")> _
    Public Property FontStyle() As FontStyle
        Get
            Return mfont_style
        End Get
        Set(ByVal Value As FontStyle)
            mfont_style = Value
        End Set
    End Property
#End Region

#Region "書式"
    ''' <summary>文字の間隔(mm)</summary>
    Private mchar_gap As Single
    ''' <summary>
    ''' 文字間隔
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(False), Description("文字間隔(mm)"), Category("D.書式"), PropertyDisplayName("文字間隔")> _
    Public Property TextCharGap() As Single
        Get
            Return mchar_gap
        End Get
        Set(ByVal Value As Single)
            mchar_gap = Value
        End Set
    End Property
    ''' <summary>行高さ</summary>
    Private mline_height As Single
    ''' <summary>
    ''' 行高さ(mm)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <PropertyDisplayName("行高さ"), Category("D.書式"), Description("行高さ(mm)"), Browsable(False)> _
     Public Property TextLineHeight() As Single
        Get
            Return mline_height
        End Get
        Set(ByVal Value As Single)
            mline_height = Value
        End Set
    End Property
    ''' <summary>テキストフォーマット</summary>
    Private mformat As enFormat
    ''' <summary>
    ''' テキストの書式
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Description("テキスト書式"), PropertyDisplayName("書式"), Category("D.書式")> _
    Public Property TextFormat() As enFormat
        Get
            Return mformat
        End Get
        Set(ByVal Value As enFormat)
            mformat = Value
        End Set
    End Property
    ''' <summary>カスタム変換書式</summary>
    Private mcustom As String
    ''' <summary>
    ''' カスタム変換書式(数値は C#1# 文字は %s)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Description("テキスト書式(カスタム)"), PropertyDisplayName("書式(カスタム)"), Category("D.書式")> _
    Public Property CustomFormat() As String
        Get
            Return mcustom
        End Get
        Set(ByVal Value As String)
            mcustom = Value
        End Set
    End Property
    'VB6.NETフォーマット
    Private mvb6format As String
#End Region

#Region "その他"
    ''' <summary>混率検査実行</summary>
    Private mcheck_percent As Boolean
    ''' <summary>
    ''' 混率検査実行
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <TypeConverter(GetType(clsBooleanTextConverter))> _
    <PropertyDisplayName("混率検査"), Category("X.その他"), Description("このカラムのデータを混率として 100% のチェックを行います")> _
    <BooleanText("する", "しない")> _
    Public Property CheckPercent() As Boolean
        Get
            Return mcheck_percent
        End Get
        Set(ByVal value As Boolean)
            mcheck_percent = value
        End Set
    End Property
#End Region

#Region "単語"
    ''' <summary>単語グループ名</summary>
    Private mword_name As String
    ''' <summary>
    ''' 単語グループ名
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(False)> _
    <Description("単語グループ名"), PropertyDisplayName("単語名"), Category("F.単語")> _
    Public Property WordName() As String
        Get
            Return mword_name
        End Get
        Set(ByVal value As String)
            mword_name = value
        End Set
    End Property
    ''' <summary>単語コード</summary>
    Private mword_code As String
    ''' <summary>
    ''' 単語コード
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(False), Description("単語コード"), Category("F.単語"), PropertyDisplayName("コード")> _
    Public Property WordCode() As String
        Get
            Return mword_code
        End Get
        Set(ByVal value As String)
            mword_code = value
        End Set
    End Property
#End Region

#Region "メソッド"
    ''' <summary>
    ''' 改行を許可するか判定
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsWrap() As Boolean
        ' Wrapping is refused only when auto-wrap is off and the alignment is No or one of the
        ' left alignments; centre and right alignments always allow wrapping whatever TextAutoWrap
        ' says.
        Dim wrap As Boolean = True
        '自動改行のしない場合は改行を禁止する
        If mauto_wrap = False Then
            Select Case malignment
                Case enAlignment.No, enAlignment.LeftTop, enAlignment.LeftCenter, enAlignment.LeftBottom
                    wrap = False
            End Select
        End If
        Return wrap
    End Function
    ''' <summary>
    ''' テキスト書式を返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TextAlignmentFormat() As System.Drawing.StringFormat
        ' A new StringFormat is created on each call, built from the current alignment.
        Return AlignToStringFormat(malignment)
    End Function
    ''' <summary>
    ''' 書式設定された文字列を返す
    ''' </summary>
    ''' <param name="src"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Format(ByVal src As String, Optional ByVal tabsplit As Boolean = False, Optional ByVal cu As System.Globalization.CultureInfo = Nothing, _
        Optional ByVal parentlabel As clsLabel = Nothing) As String
        '書式設定無し
        If mformat = enFormat.Empty Then
            ' With no enFormat chosen, the whole source is passed through VB6.Format when
            ' mvb6format is non-empty, without splitting into lines; otherwise it is returned as
            ' is.
            If mvb6format.Length > 0 Then
                Return VB6.Format(src, mvb6format)
            Else
                Return src
            End If
        End If
        '改行文字で分割
        Dim lines() As String = Split(src, vbCrLf)
        ' Each CRLF-separated line is formatted on its own. A line that fails to parse, or whose
        ' formatting throws, keeps its original text because s starts as the unchanged line.
        Dim buf As New System.Text.StringBuilder
        Dim val As Double
        For lc As Integer = 0 To lines.Length - 1
            Dim l As String = lines(lc)
            Dim s As String = l
            Try
                Select Case mformat
                    Case enFormat.Currency
                        ' If cu is Nothing, ToString("C") uses the current culture's currency
                        ' format.
                        If ValText(l, val, cu) = False Then Exit Select
                        s = val.ToString("C", cu)
                    Case enFormat.Comma
                        If ValText(l, val, cu) = False Then Exit Select
                        ' The custom pattern "#,#" groups thousands, so 1234567 becomes
                        ' "1,234,567", and a value of zero produces an empty string.
                        s = val.ToString("#,#")
                    Case enFormat.Percent
                        If ValText(l, val, cu) = False Then Exit Select
                        ' Zero shows as blank, values in (0, 100] get a "%" suffix (for example 50
                        ' gives "50%"), and anything else, including negatives, shows "***%".
                        If val = 0 Then
                            s = ""
                        ElseIf val > 0 AndAlso val <= 100 Then
                            s = val.ToString & "%"
                        Else
                            s = "***%"
                        End If
                    Case enFormat.Percent100
                        If ValText(l, val, cu) = False Then Exit Select
                        If val = 0 Then
                            s = ""
                        ElseIf val > 0 AndAlso val <= 1 Then
                            ' The fraction is scaled to a percentage, so 0.25 gives "25%"; as with
                            ' Percent, zero is blank and values outside (0, 1] give "***%".
                            Dim val100 As Double = val * 100
                            s = val100.ToString & "%"
                        Else
                            s = "***%"
                        End If
                    Case enFormat.DateFormat
                        Dim d As Date = Nothing
                        ' The date is parsed with the current culture and written in the short
                        ' date pattern of cu.
                        If DateTime.TryParse(l, d) = False Then Exit Select
                        s = d.ToString("d", cu)
                    Case enFormat.CustomNumeric
                        ' With tabsplit, each tab-separated field must parse as a number, and the
                        ' fields fill placeholders {0}, {1} and so on in order. For example,
                        ' "10<tab>20" with "{0}-{1}" gives "10-20". If any field fails to parse,
                        ' the line is left unchanged.
                        If tabsplit Then
                            Dim vals() As String = l.Split(vbTab)
                            Dim objs(vals.Length - 1) As Object
                            Dim totalok As Boolean = True
                            For cm As Integer = 0 To vals.Length - 1
                                If ValText(vals(cm), val, cu) Then
                                    objs(cm) = val
                                Else
                                    totalok = False
                                    Exit For
                                End If
                            Next
                            If totalok = False Then
                                Exit Select
                            End If
                            ' The Object array is passed as the ParamArray of String.Format, so
                            ' each element becomes its own placeholder argument.
                            s = String.Format(mcustom, objs)
                        Else
                            If ValText(l, val, cu) Then
                                s = String.Format(mcustom, val)
                            End If
                        End If
                    Case enFormat.CustomString
                        If tabsplit Then
                            ' Fields are passed as strings with no parsing. A pattern that refers
                            ' to more placeholders than there are fields throws, which the Catch
                            ' absorbs, leaving the line unchanged.
                            Dim objs() As Object = l.Split(vbTab)
                            s = String.Format(mcustom, objs)
                        Else
                            s = String.Format(mcustom, l)
                        End If
                    Case enFormat.CustomDate
                        Dim d As Date = Nothing
                        If tabsplit Then
                            Dim vals() As String = l.Split(vbTab)
                            Dim objs(vals.Length - 1) As Object
                            Dim totalok As Boolean = True
                            For cm As Integer = 0 To vals.Length - 1
                                If Date.TryParse(vals(cm), d) Then
                                    objs(cm) = d
                                Else
                                    totalok = False
                                    Exit For
                                End If
                            Next
                            If totalok = False Then
                                Exit Select
                            End If
                            ' The tab-split path formats with cu through composite placeholders,
                            ' while the single-value path below treats mcustom as a date format
                            ' string such as "yyyy/MM/dd", so the same mcustom cannot suit both
                            ' modes.
                            s = String.Format(cu, mcustom, objs)
                        Else
                            If Date.TryParse(l, d) Then
                                s = d.ToString(mcustom)
                            End If
                        End If
                    Case enFormat.CustomTax
                        ' The tax type comes from the parent label when one is given; otherwise
                        ' Environ makes TaxCalculate read the type from settings.
                        If ValText(l, val, cu) = False Then Exit Select
                        Dim tax As Double = 0
                        If parentlabel IsNot Nothing Then
                            tax = TaxCalculate(val, parentlabel.LabelInfo.TaxType)
                        Else
                            tax = TaxCalculate(val, clsLabel.enTaxType.Environ)
                        End If
                        ' The placeholders are {0} for the base amount, {1} for the amount with
                        ' tax and {2} for the tax. For example, 1000 at a 10 percent rate rounded
                        ' down gives 1000, 1100 and 100.
                        Dim objs() As Object = {val, val + tax, tax}
                        If cu Is Nothing Then
                            s = String.Format(mcustom, objs)
                        Else
                            s = String.Format(cu, mcustom, objs)
                        End If
                End Select
            Catch ex As Exception

            End Try
            ' The separator goes before every line except the first, so there is no trailing
            ' newline. AppendLine writes Environment.NewLine rather than the vbCrLf used for
            ' splitting.
            If lc > 0 Then buf.AppendLine()
            buf.Append(s)
        Next
        Return buf.ToString
    End Function
#End Region

#Region "Shared"
    ''' <summary>
    ''' 矩形領域Src矩形のdst矩形での配置位置を算出
    ''' </summary>
    ''' <param name="dst"></param>
    ''' <param name="src"></param>
    ''' <param name="align"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RectangleAlign(ByVal dst As RectangleF, ByVal src As RectangleF, ByVal align As enAlignment) As PointF
        ' Only the location of a copy of dst is moved; dst's size and src's location play no part
        ' in the result. For example, with dst (10, 20, 100 x 50), src 40 x 10 and CenterCenter, X
        ' = 10 + 30 = 40 and Y = 20 + 20 = 40. A src larger than dst gives an offset before dst's
        ' origin.
        Dim rc As RectangleF = dst
        With rc
            Select Case align
                Case enAlignment.LeftTop, enAlignment.No
                Case enAlignment.LeftCenter
                    .Y = dst.Y + (dst.Height - src.Height) / 2
                Case enAlignment.LeftBottom
                    .Y = dst.Y + (dst.Height - src.Height)
                Case enAlignment.CenterTop
                    .X = dst.X + (dst.Width - src.Width) / 2
                Case enAlignment.CenterCenter
                    .X = dst.X + (dst.Width - src.Width) / 2
                    .Y = dst.Y + (dst.Height - src.Height) / 2
                Case enAlignment.CenterBottom
                    .X = dst.X + (dst.Width - src.Width) / 2
                    .Y = dst.Y + (dst.Height - src.Height)
                Case enAlignment.RightTop
                    .X = dst.X + (dst.Width - src.Width)
                Case enAlignment.RightCenter
                    .X = dst.X + (dst.Width - src.Width)
                    .Y = dst.Y + (dst.Height - src.Height) / 2
                Case enAlignment.RightBottom
                    .X = dst.X + (dst.Width - src.Width)
                    .Y = dst.Y + (dst.Height - src.Height)
            End Select
            ' Assigning to the function name sets the return value, which is the moved top-left
            ' corner.
            RectangleAlign = .Location
        End With
    End Function
    Public Shared Function RectangleAlign(ByVal dst As SizeF, ByVal src As SizeF, ByVal align As enAlignment) As PointF
        ' Both sizes are placed at the origin, so the result is the offset inside a box of size
        ' dst.
        Dim d As RectangleF = New RectangleF(New PointF(0, 0), dst)
        Dim s As RectangleF = New RectangleF(New PointF(0, 0), src)
        Return RectangleAlign(d, s, align)
    End Function
    Public Shared Function RectangleAlign(ByVal dst As Rectangle, ByVal src As Size, ByVal align As enAlignment) As Point
        ' The offset is computed in floating point and then truncated toward zero, so a centring
        ' offset of 30.5 becomes 30.
        Return Point.Truncate(RectangleAlign(CType(dst, RectangleF), CType(New Rectangle(dst.Location, src), RectangleF), align))
    End Function

    ''' <summary>
    ''' 揃えキーのStringFormatを返す
    ''' </summary>
    ''' <param name="alignment"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AlignToStringFormat(ByVal alignment As enAlignment) As StringFormat
        Dim tformat As New System.Drawing.StringFormat

        ' Both axes start at Near, so No and LeftTop, which have no branch body, give a top-left
        ' StringFormat.
        Dim ha As StringAlignment = StringAlignment.Near
        Dim va As StringAlignment = StringAlignment.Near
        Select Case alignment
            Case enAlignment.LeftTop
            Case enAlignment.LeftCenter
                va = StringAlignment.Center
            Case enAlignment.LeftBottom
                va = StringAlignment.Far
            Case enAlignment.CenterTop
                ha = StringAlignment.Center
            Case enAlignment.CenterCenter
                ha = StringAlignment.Center
                va = StringAlignment.Center
            Case enAlignment.CenterBottom
                ha = StringAlignment.Center
                va = StringAlignment.Far
            Case enAlignment.RightTop
                ha = StringAlignment.Far
            Case enAlignment.RightCenter
                ha = StringAlignment.Far
                va = StringAlignment.Center
            Case enAlignment.RightBottom
                ha = StringAlignment.Far
                va = StringAlignment.Far
        End Select
        With tformat
            .Alignment = ha
            .LineAlignment = va
        End With
        Return tformat
    End Function

    Public Shared Function AlignToGridTextAlign(ByVal alignment As enAlignment) As C1.Win.C1FlexGrid.TextAlignEnum
        Dim gtextalign As C1.Win.C1FlexGrid.TextAlignEnum
        ' enAlignment.No has no case, so the result is the grid enum's default zero value.
        Select Case alignment
            Case enAlignment.LeftTop
                gtextalign = C1.Win.C1FlexGrid.TextAlignEnum.LeftTop
            Case enAlignment.LeftCenter
                gtextalign = C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter
            Case enAlignment.LeftBottom
                gtextalign = C1.Win.C1FlexGrid.TextAlignEnum.LeftBottom
            Case enAlignment.CenterTop
                gtextalign = C1.Win.C1FlexGrid.TextAlignEnum.CenterTop
            Case enAlignment.CenterCenter
                gtextalign = C1.Win.C1FlexGrid.TextAlignEnum.CenterCenter
            Case enAlignment.CenterBottom
                gtextalign = C1.Win.C1FlexGrid.TextAlignEnum.CenterBottom
            Case enAlignment.RightTop
                gtextalign = C1.Win.C1FlexGrid.TextAlignEnum.RightTop
            Case enAlignment.RightCenter
                gtextalign = C1.Win.C1FlexGrid.TextAlignEnum.RightCenter
            Case enAlignment.RightBottom
                gtextalign = C1.Win.C1FlexGrid.TextAlignEnum.RightBottom
        End Select
        Return gtextalign
    End Function


    ''' <summary>
    ''' 数字に変換できる値を変換する
    ''' </summary>
    ''' <param name="txt"></param>
    ''' <param name="v"></param>
    ''' <param name="cu"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ValText(ByVal txt As String, ByRef v As Double, Optional ByVal cu As System.Globalization.CultureInfo = Nothing) As Boolean
        ' The result starts as success, and only the failure branches set it to False; on failure
        ' v is left untouched.
        ValText = True
        ' Trim is called before the Try, so txt must not be Nothing; an empty or all-space string
        ' ends in the False branch.
        Dim str As String = txt.Trim
        Dim vals As Double = 0
        If cu Is Nothing Then cu = System.Globalization.CultureInfo.CurrentCulture
        Try
            ' Turns full-width characters such as digits into half-width ones for the culture. If
            ' the conversion throws, for example because the locale does not support it, the
            ' trimmed text is used as is.
            str = StrConv(str, VbStrConv.Narrow, cu.LCID)
        Catch ex As Exception

        End Try
        ' NumberStyles.Number accepts a sign, a decimal point, group separators and surrounding
        ' spaces in cu's format, but no currency or percent signs, so "1,234.5" parses here while
        ' "50%" does not.
        If Double.TryParse(str, System.Globalization.NumberStyles.Number, cu.NumberFormat, vals) Then
            v = vals
        Else
            Try
                ' The fallback works only when the text begins with a digit. It strips half-width
                ' and full-width percent signs and lets Val read the leading number, so "50%"
                ' gives 50 and "12abc" gives 12.
                If str.Trim.Length > 0 AndAlso Char.IsDigit(str, 0) Then
                    '先頭が数字なら
                    str = str.Replace("%", "")
                    str = str.Replace("％", "")
                    v = Val(str)
                Else
                    ValText = False
                End If
            Catch ex As Exception
                ValText = False
            End Try
        End If
    End Function
    Public Shared Function TaxCalculate(ByVal v As Double, Optional ByVal taxtype As clsLabel.enTaxType = clsLabel.enTaxType.Environ) As Double
        TaxCalculate = 0
        ' The rate setting is a percentage, so a setting of 8 gives 0.08. CDbl throws if the
        ' setting cannot be converted.
        Dim rate As Double = CDbl(clsShared.ParentSettingItem("taxRate")) / 100
        If taxtype = clsLabel.enTaxType.Environ Then
            ' Environ means the rounding rule is read from settings each time this is called.
            taxtype = CType(clsShared.ParentSettingItem("taxType"), clsLabel.enTaxType)
        End If
        ' For 1234 at 8 percent the raw tax is 98.72: Cutoff gives 98, Roundup gives 99 and Round
        ' gives 99. Any other type leaves the result at 0.
        Select Case taxtype
            Case clsLabel.enTaxType.Cutoff : TaxCalculate = Math.Floor(v * rate)     '切り捨て
            Case clsLabel.enTaxType.Roundup : TaxCalculate = Math.Ceiling(v * rate)     '切り上げ
            Case clsLabel.enTaxType.Round : TaxCalculate = Math.Floor(v * rate + 0.5) '四捨五入
        End Select
    End Function
#End Region

End Class

''' <summary>
''' clsLayoutFormatプロパティコンバータクラス
''' </summary>
''' <remarks></remarks>
Public Class clsLayoutFormatConverter
    Inherits PropertyDisplayConverter

    ''' <summary>
    ''' Conversion is also declared possible to the clsLayoutFormat type itself; every other
    ''' destination goes to the base converter.
    ''' </summary>
    Public Overloads Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                      ByVal destinationType As System.Type) As Boolean
        If destinationType Is GetType(clsLayoutFormat) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function
    ''' <summary>
    ''' clsLayoutFormatオブジェクトのStringType変換
    ''' </summary>
    ''' <param name="context"></param>
    ''' <param name="culture"></param>
    ''' <param name="value"></param>
    ''' <param name="destinationType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                              ByVal culture As System.Globalization.CultureInfo, _
                              ByVal value As Object, _
                              ByVal destinationType As System.Type) As Object
        ' Only a clsLayoutFormat shown as a string gets a custom summary; everything else goes to
        ' the base ConvertTo.
        If destinationType Is GetType(System.String) And TypeOf value Is clsLayoutFormat Then
            Dim fmt As clsLayoutFormat = DirectCast(value, clsLayoutFormat)
            Dim alnm As String = ""
            Dim rtn As String = ""
            alnm = EnumDisplayNameAttribute.GetDisplayName(GetType(clsLayoutFormat.enAlignment), fmt.TextAlignment)
            ' A named column is summarised by its name and alignment; an unnamed one is summarised
            ' by its width, font name and alignment. The pattern is passed through clsMessage.Text
            ' before formatting.
            If fmt.Name.Trim.Length > 0 Then
                rtn = String.Format(clsMessage.Text("{0} (揃え:{1})"), fmt.Name, alnm)
            Else
                rtn = String.Format(clsMessage.Text("{0},{1} (揃え:{2})"), fmt.TabWidth, fmt.FontName, alnm)
            End If
            Return rtn
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class
End Namespace
