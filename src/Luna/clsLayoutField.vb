' Keeps a label layout field's barcode settings and draws the barcode, and holds the stored state
' for the other field kinds (block, shape, image, grid image, table reference, RFID and text).
' Each barcode property carries localized grid attributes and stores its value in an m-prefixed
' field, with some conversion or coupling between properties. field_draw_barcode reads those
' fields, configures one clsVbBarcodeExt shared by every instance, asks it for an EMF, and passes
' the image with its size in mm to draw_image. When a bitmap buffer exists and the draw flags lack
' the Field bit, that buffer is redrawn instead of building a new image. The shared control and
' its busy flag are class-wide state, so only one barcode build runs on the control at a time.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design
Imports System.Xml.Serialization


Namespace Luna
<Serializable(), DefaultProperty("Type"), TypeConverter(GetType(PropertyDisplayConverter))> _
Partial Public Class clsLayoutField
    Implements IDisposable
#Region "バーコードフィールド(一部)"
    ''' <summary>
    ''' Grid category for the 2-of-5 setting. It is separate from the other barcode categories, so
    ''' that setting gets its own group in the property grid.
    ''' </summary>
    Private Const CATEGORY_BAR_2OF5 As String = "種別_バーコード(2OF5)"
#Region "2OF5設定"
    ''' <summary>2of5 の種類</summary>
    Private _Barcode2of5Type As enFieldBarcode2of5Type
#End Region
#Region "プロパティ"
    ''' <summary>
    ''' The chosen 2-of-5 variant is passed unchanged to the barcode control as Type2of5 when the
    ''' barcode is drawn. DefaultValue only marks the grid and serializer default; it does not set
    ''' the backing field.
    ''' </summary>
    <PropertyDisplayName("種別"), Category(CATEGORY_BAR_2OF5), DefaultValue(GetType(enFieldBarcode2of5Type), "Interleaved"), Description("2OF5 の種類を指定"), LayoutFieldType(enFieldType.Barcode)> _
    Public Property Barcode2of5Type() As enFieldBarcode2of5Type
        Get
            Return _Barcode2of5Type
        End Get
        Set(ByVal value As enFieldBarcode2of5Type)
            _Barcode2of5Type = value
        End Set
    End Property
#End Region
#End Region
#Region "バーコードフィールド(99)"
#Region "バーコード設定"
    ''' <summary>バーコード文字</summary>
    Private mbarcode_string As String
    ''' <summary>バーコードタイプ(1～31)</summary>
    Private mbarcode_type As enFieldBarcodeType
    ''' <summary>バーコードCMM種別</summary>
    Private mbarcode_cmm As String
    ''' <summary>バーコード幅(JAN,UPC自動,NW7,Code39,Code128 mm)</summary>
    Private mbarcode_width As Single
    ''' <summary>バーコード高さ(mm)</summary>
    Private mbarcode_height As Single
    ''' <summary>バーコードズーム率(%)</summary>
    Private mbarcode_zoom As Integer
    ''' <summary>ヒューマン文字指定</summary>
    Private mbarcode_human As Boolean
    ''' <summary>バーコードヒューマン文字フォント名</summary>
    Private mbarcode_fontname As String
    ''' <summary>ヒューマン文字スタイル</summary>
    Private mbarcode_fontstyle As FontStyle
    ''' <summary>ヒューマン文字高さ(0=自動,mm)</summary>
    Private mbarcode_fontheight As Single
    ''' <summary>バーコードチェック指定</summary>
    Private mbarcode_check As Boolean
    ''' <summary>バーコードバイナリー</summary>
    Private mbarcode_binary As Byte()
    ''' <summary>黒色係数(%)</summary>
    Private mbarcode_blackratio As Integer
    ''' <summary>JAN/UPCヒゲ指定</summary>
    Private mbarcode_hige As Boolean
    ''' <summary>JANサイズ指定</summary>
    Private mbarcode_jansize As enFieldBarcodeJanSize
    ''' <summary>ITFベアラー枠指定</summary>
    Private mbarcode_bearer As Boolean
    ''' <summary>最小エレメント幅(NW7,Code39,Code128  mm)</summary>
    Private mbarcode_element As Single
    ''' <summary>太エレメント比率(NW7,ITF,Code39,Code128  2.0～3.0)</summary>
    Private mbarcode_ratio As Single
    ''' <summary>バーコードキャラクタの間隔(mm)</summary>
    Private mbarcode_chargap As Single
    ''' <summary>NW7 スタート文字(abcdtn*ABCD)</summary>
    Private mbarcode_start_char As Char
    ''' <summary>NW7 ストップ文字(abcdtn*ABCD)</summary>
    Private mbarcode_stop_char As Char
    ''' <summary>NW7 チェックデジット式</summary>
    Private mbarcode_check_pattern As enFieldBarcodeCheckPattern
    ''' <summary>128コードセット</summary>
    Private mbarcode_codeset As enFieldBarcodeCodeSets
    '''<summary>スキャナ最小システム黒バー拡大幅(mil)</summary>
    Private mbarcode_black_revision As Integer
    '''<summary>スキャナ最小システム白スペース拡大幅(mil)</summary>
    Private mbarcode_white_revision As Integer
    ''' <summary>GS1-128 単体使用時先頭にFNC1相当コードを付加する</summary>
    Private mbarcode_gs1_128fix As Boolean
    ''' <summary>QRコードモデル</summary>
    Private mbarcode_qr_model As enFieldBarcodeQrModel
    ''' <summary>QRコード型式</summary>
    Private mbarcode_qr_type As enFieldBarcodeQrType
    ''' <summary>QRコード誤り訂正レベル</summary>
    Private mbarcode_qr_level As enFieldBarcodeQrLevel
    ''' <summary>QRコードマスクパターン</summary>
    Private mbarcode_qr_mask As enFieldBarcodeQrMask
    ''' <summary>QRコード結合式</summary>
    Private mbarcode_qr_connect As enFieldBarcodeQrConnect
    ''' <summary>PDFモデル(0,1,2)</summary>
    Private mbarcode_pdf_model As enFieldBarcodePdfModel
    ''' <summary>PDF列数(0=自動,1～30)</summary>
    Private mbarcode_pdf_column As Integer
    ''' <summary>PDF行数(0=自動,1～90)</summary>
    Private mbarcode_pdf_row As Integer
    ''' <summary>PDF誤り訂正レベル(0～8)</summary>
    Private mbarcode_pdf_level As Integer
    ''' <summary>PDF初期化指定</summary>
    Private mbarcode_pdf_initial As Boolean
    ''' <summary>PDFスケール(1.0～16.0)</summary>
    Private mbarcode_pdf_ratio As Single
    ''' <summary>バーコード先頭,末尾の空白を消去</summary>
    Private mbarcode_trim As Boolean
    ''' <summary>バーコード印字起点</summary>
    Private mbarcode_org As enDrawOrgin
    ''' <summary>バーコード印字補正オフセット</summary>
    Private mbarcode_ofs As PointF
#End Region
#Region "バーコード共通定数"
    ''' <summary>
    ''' NW7,Codabarスタートストップ文字
    ''' </summary>
    Private Const NW7_StartStopChar As String = "abcdtn*ABCD"
#End Region
#Region "バーコード共通変数"
#End Region
#Region "バーコードフィールド"
    ''' <summary>
    ''' Category names that group the barcode properties below in the property grid. Each one is a
    ''' constant, so every attribute that uses the same constant lands in the same group.
    ''' </summary>
    Private Const CATEGORY_BAR As String = "種別 バーコード"
    Private Const CATEGORY_BAR2 As String = "種別_バーコード 詳細1"
    Private Const CATEGORY_BAR3 As String = "種別_バーコード 詳細2"
    Private Const CATEGORY_BAR_JAN As String = "種別_バーコード(JAN/UPC)"
    Private Const CATEGORY_BAR_NW As String = "種別_バーコード(NW7)"
    Private Const CATEGORY_BAR_ITF As String = "種別_バーコード(ITF)"
    Private Const CATEGORY_BAR_128 As String = "種別_バーコード(C128)"
    Private Const CATEGORY_BAR_QR As String = "種別_バーコード(QR)"
    Private Const CATEGORY_BAR_PDF As String = "種別_バーコード(PDF)"

#Region "バーコード設定"
    ''' <summary>QRコード制御コードを特殊文字としてエスケープする</summary>
    Private _BarcodeQrEscape As Boolean
#End Region

#Region "プロパティ"
    ''' <summary>
    ''' The field's own barcode type. field_draw_barcode maps it to the control's BarType and also
    ''' passes it unchanged as TypeExt.
    ''' </summary>
    <PropertyDisplayName("バーの種類"), Category(CATEGORY_BAR), Description("バーコードフィールドの種別"), LayoutFieldType(enFieldType.Barcode)> _
    Public Property BarcodeType() As enFieldBarcodeType
        Get
            Return mbarcode_type
        End Get
        Set(ByVal value As enFieldBarcodeType)
            mbarcode_type = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the raw text first and then hands the same value to TextUpdate. Trimming
    ''' and NW7 start/stop characters are not applied here; BarCodeTextWithStartStopChar applies
    ''' them when the text is read for output.
    ''' </summary>
    <Editor(GetType(clsTextEditor), GetType(UITypeEditor)), LayoutFieldType(enFieldType.Barcode), Category(CATEGORY_BAR), Description("バーコード内容"), PropertyDisplayName("内容")> _
    Public Property BarcodeText() As String
        Get
            Return mbarcode_string
        End Get
        Set(ByVal value As String)
            mbarcode_string = value
            TextUpdate(value)
        End Set
    End Property

    ''' <summary>
    ''' A value of 0 is not sent to the control as is. When drawing, 0 falls back to the field
    ''' height, and to 10mm when that is also 0.
    ''' </summary>
    <Description("バーコード高さ(mm) 規定値 0=自動"), LayoutFieldType(enFieldType.Barcode), DefaultValue(GetType(Single), "0"), Category(CATEGORY_BAR), PropertyDisplayName("バーの高さ(mm)")> _
    Public Property BarcodeHeight() As Single
        Get
            Return mbarcode_height
        End Get
        Set(ByVal value As Single)
            mbarcode_height = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to the control as ShowMessage, which decides whether the human-readable text is drawn
    ''' under the bars.
    ''' </summary>
    <LayoutFieldType(enFieldType.Barcode), Category(CATEGORY_BAR), TypeConverter(GetType(clsBooleanTextConverter)), BooleanText(New String() {"あり", "なし"}), Description("ヒューマン文字"), PropertyDisplayName("可読文字")> _
    Public Property BarcodeHuman() As Boolean
        Get
            Return mbarcode_human
        End Get
        Set(ByVal value As Boolean)
            mbarcode_human = value
        End Set
    End Property

    ''' <summary>
    ''' Read only by BarCodeTextWithStartStopChar, so the stored BarcodeText keeps its spaces and
    ''' only the output text is trimmed.
    ''' </summary>
    <PropertyDisplayName("前後空白を除外"), LayoutFieldType(enFieldType.Barcode), Category(CATEGORY_BAR), TypeConverter(GetType(clsBooleanTextConverter)), BooleanText(New String() {"する", "しない"}), Description("コードの前後の空白を取り除きます")> _
    Public Property BarcodeTrim() As Boolean
        Get
            Return mbarcode_trim
        End Get
        Set(ByVal value As Boolean)
            mbarcode_trim = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid; users edit it through BarcodeCmmSubtype3. This property is the one
    ''' that persists the value, because the subtype property is XmlIgnore.
    ''' </summary>
    <PropertyDisplayName("CMM種別"), Category(CATEGORY_BAR2), DefaultValue(GetType(String), ""), Description("CMMプリンター直接出力時のバーコードの補助種別、JANのときは1"), LayoutFieldType(enFieldType.Barcode), Browsable(False)> _
    Public Property BarcodeCmm() As String
        Get
            Return mbarcode_cmm
        End Get
        Set(ByVal value As String)
            Dim num As Integer = 0
            ' Only text that parses to 1 through 9 is kept. For example "5" is stored, while "0",
            ' "10", "abc" and an empty string all become "". Integer.TryParse with default styles
            ' also accepts surrounding spaces or a sign, and in that case the original text is
            ' stored as given.
            If Integer.TryParse(value, num) AndAlso num > 0 AndAlso num < 10 Then
                mbarcode_cmm = value
            Else
                mbarcode_cmm = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' View of mbarcode_cmm as an enum for the grid, not a separate stored value.
    ''' </summary>
    <DefaultValue(GetType(enFieldBarcodeCmmSubtype3), "Image"), PropertyDisplayName("CMMバーコード密度"), XmlIgnore(), Description("CMMプリンター内蔵バーコードの密度選択、イメージのときは画像出力(ヘッドテストなし)"), LayoutFieldType(enFieldType.Barcode), Category(CATEGORY_BAR2)> _
    Public Property BarcodeCmmSubtype3() As enFieldBarcodeCmmSubtype3
        Get
            Dim subtype As enFieldBarcodeCmmSubtype3
            Dim num As Integer = 0
            ' With an empty code the getter skips parsing and falls through to Image. For example
            ' "3" gives enum value 3.
            If mbarcode_cmm.Length > 0 AndAlso Integer.TryParse(mbarcode_cmm, num) Then
                Try
                    subtype = CType(num, enFieldBarcodeCmmSubtype3)
                    Return subtype
                Catch ex As Exception
                End Try
            End If
            ' Reached for an empty code or text that does not parse, so Image stands for "no CMM
            ' density chosen".
            Return enFieldBarcodeCmmSubtype3.Image
        End Get
        Set(ByVal value As enFieldBarcodeCmmSubtype3)
            Dim num As Integer = 0
            Try
                ' Turns the enum into its numeric value, which is then written to mbarcode_cmm as
                ' text.
                num = CInt(value)
            Catch ex As Exception
            End Try
            ' A positive value is written straight into mbarcode_cmm without the 1 to 9 check in
            ' BarcodeCmm. Zero or below, which includes the conversion falling back to 0, clears
            ' the code so that the getter reports Image.
            If num > 0 Then
                mbarcode_cmm = num.ToString()
            Else
                mbarcode_cmm = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as is and sent to the control as BarWidth. Unlike the height, 0 is passed through
    ''' unchanged rather than replaced here.
    ''' </summary>
    <Description("バーコードの幅(JAN,UPC,ITF以外) 規定値 0=自動"), Category(CATEGORY_BAR2), DefaultValue(GetType(Single), "0"), LayoutFieldType(enFieldType.Barcode), PropertyDisplayName("バーの幅(mm)")> _
    Public Property BarcodeWidth() As Single
        Get
            Return mbarcode_width
        End Get
        Set(ByVal value As Single)
            mbarcode_width = value
        End Set
    End Property

    ''' <summary>
    ''' The setter does not enforce the ranges in the description. BarcodeJanSize also writes this
    ''' property, so a later JAN size change can overwrite a zoom the user entered.
    ''' </summary>
    <Category(CATEGORY_BAR2), DefaultValue(GetType(Integer), "100"), LayoutFieldType(enFieldType.Barcode), PropertyDisplayName("ズーム(%)"), Description("ズーム(JAN,UPC:50～200%,ITF:25～120%) 規定値100%")> _
    Public Property BarcodeZoom() As Integer
        Get
            Return mbarcode_zoom
        End Get
        Set(ByVal value As Integer)
            mbarcode_zoom = value
        End Set
    End Property

    ''' <summary>
    ''' Font family for the human-readable text. Only the family and style reach the control's Font;
    ''' the height is sent separately through BarcodeFontSize.
    ''' </summary>
    <Description("フォント名"), Category(CATEGORY_BAR2), TypeConverter(GetType(clsFontNameConverter)), LayoutFieldType(enFieldType.Barcode), PropertyDisplayName("フォント名")> _
    Public Property BarcodeFontName() As String
        Get
            Return mbarcode_fontname
        End Get
        Set(ByVal value As String)
            ' If "OCR-B" is asked for but is not installed while "OCRB" is, the installed name is
            ' stored instead. For example, on a machine with only "OCRB", setting "OCR-B" stores
            ' "OCRB". In every other case the name is stored unchanged.
            If value = "OCR-B" AndAlso Not clsFont.ExistFontName(value) AndAlso clsFont.ExistFontName("OCRB") Then
                value = "OCRB"
            End If
            mbarcode_fontname = value
        End Set
    End Property

    ''' <summary>
    ''' Sent to the control as CharSize in mm. The font object itself is always built at 10pt, so
    ''' this value, not the font size, sets the text height.
    ''' </summary>
    <Category(CATEGORY_BAR2), PropertyDisplayName("フォントサイズ(mm)"), DefaultValue(GetType(Single), "0"), Description("フォントの高さ(mm)"), LayoutFieldType(enFieldType.Barcode)> _
    Public Property BarcodeFontSize() As Single
        Get
            Return mbarcode_fontheight
        End Get
        Set(ByVal value As Single)
            mbarcode_fontheight = value
        End Set
    End Property

    ''' <summary>
    ''' Combined with BarcodeFontName into the Font passed to the control.
    ''' </summary>
    <PropertyDisplayName("フォントスタイル"), LayoutFieldType(enFieldType.Barcode), Category(CATEGORY_BAR2), Description("フォントスタイル")> _
    Public Property BarcodeFontStyle() As FontStyle
        Get
            Return mbarcode_fontstyle
        End Get
        Set(ByVal value As FontStyle)
            mbarcode_fontstyle = value
        End Set
    End Property

    ''' <summary>
    ''' When drawing, True is sent to the control as ":" in TypeSub3 and False as an empty string.
    ''' </summary>
    <PropertyDisplayName("チェックデジット"), TypeConverter(GetType(clsBooleanTextConverter)), BooleanText(New String() {"あり", "なし"}), Category(CATEGORY_BAR2), Description("チェックデジット付加"), LayoutFieldType(enFieldType.Barcode)> _
    Public Property BarcodeCheckDigit() As Boolean
        Get
            Return mbarcode_check
        End Get
        Set(ByVal value As Boolean)
            mbarcode_check = value
        End Set
    End Property

    ''' <summary>
    ''' Values outside 50 to 150 are ignored silently and the previous ratio stays. For example,
    ''' setting 40 leaves an earlier 100 in place, while 150 is accepted.
    ''' </summary>
    <Category(CATEGORY_BAR3), DefaultValue(GetType(Integer), "100"), Description("黒バーの比率(50～150%) 規定値100%"), LayoutFieldType(enFieldType.Barcode), PropertyDisplayName("黒バー比率(%)")> _
    Public Property BarcodeBlackRatio() As Integer
        Get
            Return mbarcode_blackratio
        End Get
        Set(ByVal value As Integer)
            ' Both ends are inclusive.
            If 50 <= value AndAlso value <= 150 Then
                mbarcode_blackratio = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sent to the control as Element; the setter does not check the range.
    ''' </summary>
    <Category(CATEGORY_BAR3), DefaultValue(GetType(Single), "0.508"), Description("最小エレメント幅(NW7,Code39,Code128) 規定値0.508mm"), LayoutFieldType(enFieldType.Barcode), PropertyDisplayName("最小エレメント幅(mm)")> _
    Public Property BarcodeElement() As Single
        Get
            Return mbarcode_element
        End Get
        Set(ByVal value As Single)
            mbarcode_element = value
        End Set
    End Property

    ''' <summary>
    ''' Stored here only; field_draw_barcode does not pass it to the control.
    ''' </summary>
    <Description("バーコードキャラクタの間隔(NW7,Code39) 規定値0"), DefaultValue(GetType(Single), "0"), Category(CATEGORY_BAR3), LayoutFieldType(enFieldType.Barcode), PropertyDisplayName("キャラクタ間隔(mm)")> _
    Public Property BarcodeCharGap() As Single
        Get
            Return mbarcode_chargap
        End Get
        Set(ByVal value As Single)
            mbarcode_chargap = value
        End Set
    End Property

    ''' <summary>
    ''' Sent to the control as BarRatio. The 2.0 to 3.0 range in the description is not enforced.
    ''' </summary>
    <DefaultValue(GetType(Single), "2.0"), Category(CATEGORY_BAR3), Description("太エレメントの比率(NW7,2OF5,Code39,Code128) 2.0～3.0 規定値2.0"), LayoutFieldType(enFieldType.Barcode), PropertyDisplayName("太エレメント比率")> _
    Public Property BarcodeRatio() As Single
        Get
            Return mbarcode_ratio
        End Get
        Set(ByVal value As Single)
            mbarcode_ratio = value
        End Set
    End Property

    ''' <summary>
    ''' The backing field holds the opposite of what the grid shows. An untouched field (False)
    ''' therefore reads as True, meaning the hige is on.
    ''' </summary>
    <BooleanText(New String() {"あり", "なし"}), Category(CATEGORY_BAR_JAN), Description("JAN/UPCヒゲ付加"), PropertyDisplayName("ヒゲ"), TypeConverter(GetType(clsBooleanTextConverter)), LayoutFieldType(enFieldType.Barcode)> _
    Public Property BarcodeHige() As Boolean
        Get
            ' Inverted on read to match the inverted store in the setter.
            Return Not mbarcode_hige
        End Get
        Set(ByVal value As Boolean)
            ' Inverted on write, so getter and setter round-trip to the same value.
            mbarcode_hige = Not value
        End Set
    End Property

    ''' <summary>
    ''' Choosing a fixed size also rewrites BarcodeZoom through its property.
    ''' </summary>
    <Description("JAN/UPC倍率(CMMプリンター出力時)"), Category(CATEGORY_BAR_JAN), PropertyDisplayName("倍率"), LayoutFieldType(enFieldType.Barcode), DefaultValue(GetType(enFieldBarcodeJanSize), "Auto")> _
    Public Property BarcodeJanSize() As enFieldBarcodeJanSize
        Get
            Return mbarcode_jansize
        End Get
        Set(ByVal value As enFieldBarcodeJanSize)
            mbarcode_jansize = value
            ' Normal forces zoom 100 and Reduction forces 80. Any other size, such as Auto, leaves
            ' the current zoom untouched.
            Select Case mbarcode_jansize
                Case enFieldBarcodeJanSize.Normal
                    BarcodeZoom = 100
                Case enFieldBarcodeJanSize.Reduction
                    BarcodeZoom = 80
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Added before the text by BarCodeTextWithStartStopChar only when the text does not already
    ''' begin with one of the NW7 start/stop characters.
    ''' </summary>
    <Description("NW7/CodaBar スタート文字 規定値 a"), Category(CATEGORY_BAR_NW), DefaultValue(GetType(Char), "a"), LayoutFieldType(enFieldType.Barcode), PropertyDisplayName("NW7スタート文字")> _
    Public Property BarcodeStartChar() As Char
        Get
            Return mbarcode_start_char
        End Get
        Set(ByVal value As Char)
            mbarcode_start_char = value
        End Set
    End Property

    ''' <summary>
    ''' Added after the text under the same condition as the start character; the end of the text
    ''' itself is not checked.
    ''' </summary>
    <Category(CATEGORY_BAR_NW), PropertyDisplayName("NW7ストップ文字"), DefaultValue(GetType(Char), "a"), Description("NW7/CodaBar ストップ文字 規定値 a"), LayoutFieldType(enFieldType.Barcode)> _
    Public Property BarcodeStopChar() As Char
        Get
            Return mbarcode_stop_char
        End Get
        Set(ByVal value As Char)
            mbarcode_stop_char = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as chosen; the setter does not validate it.
    ''' </summary>
    <Category(CATEGORY_BAR_NW), DefaultValue(GetType(enFieldBarcodeCheckPattern), "Md10W3"), PropertyDisplayName("NW7 C/D計算"), Description("NW7/CodaBarチェックデジット計算方法 規定値 モジュラス10/ウエイト3"), LayoutFieldType(enFieldType.Barcode)> _
    Public Property BarcodeCheckPattern() As enFieldBarcodeCheckPattern
        Get
            Return mbarcode_check_pattern
        End Get
        Set(ByVal value As enFieldBarcodeCheckPattern)
            mbarcode_check_pattern = value
        End Set
    End Property

    ''' <summary>
    ''' Code 128 code set, stored unchanged.
    ''' </summary>
    <Category(CATEGORY_BAR_128), DefaultValue(GetType(enFieldBarcodeCodeSets), "CodeSetAuto"), PropertyDisplayName("コードセット"), Description("CODE128のコードセット"), LayoutFieldType(enFieldType.Barcode)> _
    Public Property BarcodeCodeSet() As enFieldBarcodeCodeSets
        Get
            Return mbarcode_codeset
        End Get
        Set(ByVal value As enFieldBarcodeCodeSets)
            mbarcode_codeset = value
        End Set
    End Property

    ''' <summary>
    ''' Sent to the control as QRVersion when drawing.
    ''' </summary>
    <Category(CATEGORY_BAR_QR), DefaultValue(GetType(enFieldBarcodeQrType), "QRAuto"), PropertyDisplayName("型番"), Description("QRコードの型番(バージョン)"), LayoutFieldType(enFieldType.Barcode)> _
    Public Property BarcodeQrType() As enFieldBarcodeQrType
        Get
            Return mbarcode_qr_type
        End Get
        Set(ByVal value As enFieldBarcodeQrType)
            mbarcode_qr_type = value
        End Set
    End Property

    ''' <summary>
    ''' Stored here only; field_draw_barcode does not pass the model to the control.
    ''' </summary>
    <Category(CATEGORY_BAR_QR), DefaultValue(GetType(enFieldBarcodeQrModel), "QRModel2"), PropertyDisplayName("モデル"), Description("QRコードのモデル"), LayoutFieldType(enFieldType.Barcode)> _
    Public Property BarcodeQrModel() As enFieldBarcodeQrModel
        Get
            Return mbarcode_qr_model
        End Get
        Set(ByVal value As enFieldBarcodeQrModel)
            mbarcode_qr_model = value
        End Set
    End Property

    ''' <summary>
    ''' Sent to the control as QRErrorLevel.
    ''' </summary>
    <Category(CATEGORY_BAR_QR), DefaultValue(GetType(enFieldBarcodeQrLevel), "QRLevelM"), PropertyDisplayName("誤り訂正レベル"), Description("QRコードの誤り訂正レベル"), LayoutFieldType(enFieldType.Barcode)> _
    Public Property BarcodeQrLevel() As enFieldBarcodeQrLevel
        Get
            Return mbarcode_qr_level
        End Get
        Set(ByVal value As enFieldBarcodeQrLevel)
            mbarcode_qr_level = value
        End Set
    End Property

    ''' <summary>
    ''' Stored here only; the mask is not passed to the control in field_draw_barcode.
    ''' </summary>
    <Category(CATEGORY_BAR_QR), DefaultValue(GetType(enFieldBarcodeQrMask), "AutoMask"), PropertyDisplayName("マスク"), Description("QRコードのマスクパターン"), LayoutFieldType(enFieldType.Barcode)> _
    Public Property BarcodeQrMask() As enFieldBarcodeQrMask
        Get
            Return mbarcode_qr_mask
        End Get
        Set(ByVal value As enFieldBarcodeQrMask)
            mbarcode_qr_mask = value
        End Set
    End Property

    ''' <summary>
    ''' No range check in the setter; 0 means automatic according to the description.
    ''' </summary>
    <Category(CATEGORY_BAR_PDF), DefaultValue(GetType(Integer), "0"), PropertyDisplayName("列数"), Description("PDF417の列数(0=自動,1～30)"), LayoutFieldType(enFieldType.Barcode)> _
    Public Property BarcodePdfColumn() As Integer
        Get
            Return mbarcode_pdf_column
        End Get
        Set(ByVal value As Integer)
            mbarcode_pdf_column = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given with no range check.
    ''' </summary>
    <Category(CATEGORY_BAR_PDF), DefaultValue(GetType(Integer), "0"), PropertyDisplayName("行数"), Description("PDF417の行数(0=自動,3～90)"), LayoutFieldType(enFieldType.Barcode)> _
    Public Property BarcodePdfRow() As Integer
        Get
            Return mbarcode_pdf_row
        End Get
        Set(ByVal value As Integer)
            mbarcode_pdf_row = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given; nothing here limits it to 1.0 to 16.0.
    ''' </summary>
    <Category(CATEGORY_BAR_PDF), DefaultValue(GetType(Single), "1.0"), PropertyDisplayName("スケール"), Description("PDF417のスケール(1.0～16.0)"), LayoutFieldType(enFieldType.Barcode)> _
    Public Property BarcodePdfRatio() As Single
        Get
            Return mbarcode_pdf_ratio
        End Get
        Set(ByVal value As Single)
            mbarcode_pdf_ratio = value
        End Set
    End Property

    ''' <summary>
    ''' 出力するバーコード文字(前後空白除去の指定を反映)。NW7 はスタート/ストップ文字が無ければ付ける。
    ''' </summary>
    <Browsable(False), XmlIgnore()> _
    Public ReadOnly Property BarCodeTextWithStartStopChar() As String
        Get
            ' Trimming applies to the output only, so mbarcode_string keeps its original spaces.
            Dim txt As String = If(mbarcode_trim, mbarcode_string.Trim, mbarcode_string)
            ' Only the first character is tested against NW7_StartStopChar. For example "12345"
            ' with start 'a' and stop 'a' becomes "a12345a", while "A1234" is returned unchanged
            ' even though it has no trailing stop character. Empty text is never wrapped.
            If mbarcode_type = enFieldBarcodeType.CodeBar AndAlso txt.Length > 0 AndAlso NW7_StartStopChar.IndexOf(txt(0)) < 0 Then
                txt = mbarcode_start_char & txt & mbarcode_stop_char
            End If
            ' For any type other than CodeBar, the result is just the raw or trimmed text.
            Return txt
        End Get
    End Property
#End Region

#End Region
#Region "バーコード変換"
    ''' <summary>
    ''' VbBarcode
    ''' </summary>
    Private Shared WithEvents barcode_control4 As clsVbBarcodeExt = Nothing
    ''' <summary>
    ''' VbBarcode を同時に実行する場合
    ''' 実行中に呼び出されると TRUE が返却される 
    ''' </summary>
    Private Shared use_barcode_control As Boolean = True

    ''' <summary>
    ''' バーコード描画。作り直すときは clsVbBarcodeExt で EMF を作り、その寸法(mm)で回転してバッファに描く。
    ''' </summary>
    Private Function field_draw_barcode(ByVal g As Graphics) As Boolean
        ' When a buffer exists and the Field bit of mdraw_flag is clear, the cached bitmap is
        ' drawn and no new barcode is built.
        If mbitmap_buffer IsNot Nothing AndAlso (mdraw_flag And enDrawFlag.Field) = 0 Then
            Return draw_bitmap_buffer(g, mfield_size, mbarcode_ofs, mbarcode_org)
        End If
        ' Any buffer left at this point is out of date, so it is disposed and dropped before a new
        ' image is made.
        If mbitmap_buffer IsNot Nothing Then mbitmap_buffer.Dispose()
        mbitmap_buffer = Nothing
        ' Trimming and NW7 start/stop characters are applied by this property, so the control
        ' receives the text exactly as it will be encoded.
        Dim txt As String = BarCodeTextWithStartStopChar
        ' Empty text, or a build already holding the shared control, returns False with nothing
        ' drawn. The old buffer has already been released at this point.
        If txt.Length = 0 OrElse use_barcode_control = False Then Return False
        ' Marks the shared control as busy. The Finally block clears this mark even when a build
        ' fails.
        use_barcode_control = False
        Dim ret As Boolean = False
        Try
            ' Created on first use and then reused by every field, so each setting below must be
            ' assigned again on every call.
            If barcode_control4 Is Nothing Then barcode_control4 = New clsVbBarcodeExt
            With barcode_control4
                .TypeExt = mbarcode_type
                ' Types not listed here, such as 2 of 5 or DataBar, keep whatever BarType the
                ' shared instance held from its last use. For those types, only TypeExt carries
                ' the field's own type.
                Select Case mbarcode_type
                    ' Chosen by text length. For example the 13-character "4901234567894" selects
                    ' JAN13, and an 8-character value selects JAN8.
                    Case enFieldBarcodeType.JAN : .BarType = If(txt.Length <= 8, AdvanceSoftware.VBBarCode4.BarType.JAN8, AdvanceSoftware.VBBarCode4.BarType.JAN13)
                    ' Same length rule as JAN: up to 8 characters selects UPC-E, anything longer
                    ' selects UPC-A.
                    Case enFieldBarcodeType.UPC : .BarType = If(txt.Length <= 8, AdvanceSoftware.VBBarCode4.BarType.UPCE, AdvanceSoftware.VBBarCode4.BarType.UPCA)
                    Case enFieldBarcodeType.CodeBar : .BarType = AdvanceSoftware.VBBarCode4.BarType.NW7
                    Case enFieldBarcodeType.Code39 : .BarType = AdvanceSoftware.VBBarCode4.BarType.Code39
                    Case enFieldBarcodeType.Code128 : .BarType = AdvanceSoftware.VBBarCode4.BarType.Code128
                    Case enFieldBarcodeType.ITF : .BarType = AdvanceSoftware.VBBarCode4.BarType.ITF
                    Case enFieldBarcodeType.PDF : .BarType = AdvanceSoftware.VBBarCode4.BarType.PDF417
                    Case enFieldBarcodeType.QR : .BarType = AdvanceSoftware.VBBarCode4.BarType.QR
                End Select
                ' These type-specific options are assigned for every barcode type; the control is
                ' left to use the ones that fit its BarType.
                .QRVersion = mbarcode_qr_type
                .QRErrorLevel = mbarcode_qr_level
                .Type2of5 = _Barcode2of5Type
                .TypeDataBar = _BarcodeDataBarType
                .TypeSub3 = If(mbarcode_check, ":", "")
                .Value = txt
                ' Sent unchanged; a width of 0 reaches the control as 0.
                .BarWidth = mbarcode_width
                ' 高さ 0 はフィールドの高さ、それも無ければ 10mm
                .BarHeight = If(mbarcode_height > 0, mbarcode_height, If(mfield_size.Height > 0, mfield_size.Height, 10.0F))
                .Element = mbarcode_element
                .CharSize = mbarcode_fontheight
                .Zoom = mbarcode_zoom
                .BlackRatio = mbarcode_blackratio
                .BarRatio = mbarcode_ratio
                .ShowMessage = mbarcode_human
                ' A zero DPI falls back to 96 on each axis separately. For example, Dpi of 300 by
                ' 0 gives DpiX 300 and DpiY 96.
                .DpiX = If(Dpi.Width > 0, Dpi.Width, 96.0F)
                .DpiY = If(Dpi.Height > 0, Dpi.Height, 96.0F)
                ' Colors come from RawForeColor and RawBackColor rather than straight from the
                ' fields.
                .BarColor = RawForeColor()
                .BackColor = RawBackColor
                ' Fixed at 10pt: the text height is set through CharSize, so only the family and
                ' style matter here.
                .Font = New Font(mbarcode_fontname, 10.0F, mbarcode_fontstyle)
            End With
            ' The Using block disposes the EMF once draw_image returns. If the control returns
            ' Nothing, ret stays False.
            Using img As Image = barcode_control4.GetBarCodeImageEmf(True)
                If img IsNot Nothing Then
                    ' Size in mm reported by the control after the build, converted to SizeF for
                    ' draw_image together with the print offset and origin.
                    Dim sz = barcode_control4.GetScaleSizeMM()
                    ret = draw_image(g, img, New SizeF(CSng(sz.Width), CSng(sz.Height)), mbarcode_ofs, mbarcode_org)
                End If
            End Using
        Catch ex As Exception
            ' Failures are reported to the parent label's error list together with the text and
            ' the exception message, and the method returns False. A field with no parent label
            ' returns False without any report.
            If mparent_label IsNot Nothing Then mparent_label.ErrorListAdd(False, Me, clsMessage.Text("バーコードを作成できません"), txt, ex.Message)
        Finally
            ' Frees the shared control for the next field whether the build worked or not.
            use_barcode_control = True
        End Try
        ' True only when draw_image reported success.
        Return ret
    End Function
#End Region
#End Region
#Region "印字ブロックフィールド"
    ''' <summary>
    ''' Block name, full path and group together identify the referenced block file. The alignment
    ''' is kept with them.
    ''' </summary>
    Private mblock_name As String
    Private mblock_fullname As String
    Private mblock_group As String
    Private mblock_alignment As clsLayoutFormat.enAlignment
    ''' <summary>
    ''' The resolved block and its size are runtime data and are left out of serialization; only the
    ''' names above are persisted.
    ''' </summary>
    <NonSerialized()> _
    Private mblock As clsLayout.clsLayoutBlock
    <NonSerialized()> _
    Private mblock_size As SizeF
#Region "印字ブロックフィールド"
    Private Const CATEGORY_BLOCK As String = "種別 ブロック"
#End Region
    <Category(CATEGORY_BLOCK), PropertyDisplayName("グループ名"), Description("ブロックのグループ(フォルダー)名"), LayoutFieldType(enFieldType.Block), TypeConverter(GetType(cls_block_grouplist_converter))> _
    Public Property BlockGroupName() As String
        Get
            Return mblock_group
        End Get
        Set(ByVal value As String)
            ' Changing the group drops the cached block, so Block returns Nothing until mblock is
            ' assigned again.
            mblock_group = value
            mblock = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Choices come from cls_block_namelist_converter, and the file type attribute ties the name to
    ''' block files.
    ''' </summary>
    <Category(CATEGORY_BLOCK), PropertyDisplayName("ブロック名"), Description("ブロックの登録名称"), LayoutFieldType(enFieldType.Block), PropertyFileExtention(clsFileName.enFileType.Block), TypeConverter(GetType(cls_block_namelist_converter))> _
    Public Property BlockName() As String
        Get
            Return mblock_name
        End Get
        Set(ByVal value As String)
            ' 別のブロック名になったらフルパスは探し直す
            If clsFileName.GetFileNameWithoutExtension(mblock_fullname, "") <> value Then mblock_fullname = ""
            ' The full path is compared and cleared before the new name is stored. For example, a
            ' full path whose file name is "A" is kept when the name is set to "A" and cleared
            ' when it is set to "B".
            mblock_name = value
            mblock = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid. Setting it also clears the cached block.
    ''' </summary>
    <Category(CATEGORY_BLOCK), Browsable(False), Description("ブロックファイルのフルパス")> _
    Public Property BlockFullName() As String
        Get
            Return mblock_fullname
        End Get
        Set(ByVal value As String)
            mblock_fullname = value
            mblock = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Read-only access to the cached block; neither this getter nor the setters above load it.
    ''' </summary>
    <Browsable(False), XmlIgnore()> _
    Public ReadOnly Property Block() As clsLayout.clsLayoutBlock
        Get
            Return mblock
        End Get
    End Property
#End Region
#Region "バーコードフィールド(99_99)"
    ''' <summary>
    ''' Grid category for the DataBar settings.
    ''' </summary>
    Private Const CATEGORY_BAR_DATABAR As String = "種別_バーコード(DataBar)"
#Region "DataBar設定"
    ''' <summary>
    ''' The DataBar type is sent to the control as TypeDataBar on every draw, including for
    ''' non-DataBar types.
    ''' </summary>
    Private _BarcodeDataBarType As enFieldBarcodeDataBarType
    ''' <summary>
    ''' DataBar separator value, stored with the field.
    ''' </summary>
    Private _BarcodeDataBarSeparator As Integer
#End Region
#End Region
#Region "バーコードフィールド(99_98)"
    ''' <summary>バーコード DataMatrix最小横(x block)</summary>
    Private mbarcode_datamatrix_sizew As Integer
    ''' <summary>バーコード DataMatrix最小縦(x block)</summary>
    Private mbarcode_datamatrix_sizeh As Integer
    ''' <summary>DataMatrix指定可能なコードブロック組み合わせ</summary>
    Private mbarcode_datamatrix_combination As Size()
    ''' <summary>DataMatrix指定可能な正方形ブロック</summary>
    Private mbarcode_datamatrix_square As Integer()
    ''' <summary>
    ''' Grid category for the DataMatrix settings.
    ''' </summary>
    Private Const CATEGORY_BAR_DATAMATRIX As String = "種別_バーコード(DataMatrix)"
#Region "DataMatrix設定"
    ''' <summary>
    ''' DataMatrix options stored with the field; field_draw_barcode does not read them.
    ''' </summary>
    Private _BarcodeDataMatrixErrorLevel As Integer
    Private _BarcodeDataMatrixDot As Integer
    Private _BarcodeDataMatrixCodeType As enFieldBarcodeDataMatrixValueType
    Private _BarcodeDataMatrixLength As Integer
#End Region
#End Region
#Region "クラス変数(フィールド)"
    ''' <summary>
    ''' フィールドの固有番号
    ''' </summary>
    Private muid As Long
    ''' <summary>
    ''' フィールドのフィールド種別を定義する名称
    ''' </summary>
    Private mfield_type As enFieldType
    ''' <summary>
    ''' フィールドの配置位置(原点基準)
    ''' </summary>
    Private mfield_location As PointF
    ''' <summary>
    ''' フィールドのサイズ(原点基準)
    ''' </summary>
    Private mfield_size As SizeF
    ''' <summary>
    ''' フィールドの名称
    ''' </summary>
    Private mname As String
    ''' <summary>
    ''' フィールドのコメント
    ''' </summary>
    Private mcomment As String
    ''' <summary>
    ''' フィールドの回転角度(文字とバーコードのみ)
    ''' </summary>
    Private mangle As Single
    ''' <summary>
    ''' フィールドの印字可能(実行時指定)
    ''' </summary>
    ''' <remarks>True:印字可 False:印字無</remarks>
    Private mvisible As Boolean
    ''' <summary>
    ''' フィールドの入力可能(実行時指定)
    ''' </summary>
    ''' <remarks>True:入力可 False:入力無</remarks>
    Private minput As Boolean
    ''' <summary>
    ''' フィールドのフィールド保護パスワード
    ''' </summary>
    Private mlock As Boolean
    ''' <summary>
    ''' フィールドの印字許可
    ''' </summary>
    ''' <remarks>True:印字 False:非印字</remarks>
    Private mprint As Boolean
    ''' <summary>
    ''' フィールド上にレイアウトがある場合上に出す
    ''' </summary>
    ''' <remarks>True:上にレイアウトがある場合描画位置を上げる</remarks>
    Private mover As Boolean
    ''' <summary>
    ''' フィールドの印字済み判定値
    ''' </summary>
    ''' <remarks>印字済みのフィールドの値には頭が付く</remarks>
    Private mhead_index As clsPrinterInfo.enPrinterHead
    ''' <summary>
    ''' フィールドの前景色
    ''' </summary>
    Private mfore_color As Color
    ''' <summary>
    ''' フィールドの２番目前景色
    ''' </summary>
    Private mfore_color2 As Color
    ''' <summary>
    ''' フィールドの背景色
    ''' </summary>
    Private mback_color As Color
    ''' <summary>
    ''' フィールドの塗りつぶし色
    ''' </summary>
    Private mfill_color As Color
    ''' <summary>
    ''' フィールドの透過率(0～100%)
    ''' </summary>
    Private mopacity As Integer
    ''' <summary>
    ''' フィールドのフォント名
    ''' </summary>
    Private mfont_name As String
    ''' <summary>
    ''' フィールドのフォントサイズ
    ''' </summary>
    Private mfont_size As SizeF
    ''' <summary>
    ''' フィールドのフォントスタイル
    ''' </summary>
    Private mfont_style As FontStyle
    ''' <summary>
    ''' フィールド起動するプログラム名称
    ''' </summary>
    Private mfile_name As String
    ''' <summary>
    ''' フィールド起動プログラムに渡す値
    ''' </summary>
    Private mlink_uri As Uri
    ''' <summary>
    ''' フィールドの格納オブジェクト
    ''' </summary>
    Private mtag_object As Object
    ''' <summary>
    ''' フィールドのマクロ関数文字列("名前(:パラメータ)"
    ''' </summary>
    Private mscript_function As String
    ''' <summary>
    ''' フィールドのマクロ実行時の設定値("プロパティ=値")
    ''' </summary>
    Private mscript_value As String
    ''' <summary>
    ''' フィールド領域(mm:定規制限無)
    ''' </summary>
    Private marea_outside_mm As RectangleF
#Region "ワークレイアウトパラメータ"
    ''' <summary>
    ''' Parent label and edit state. They are excluded from serialization, so the parent label has
    ''' to be set again after deserialization before error reports can reach it.
    ''' </summary>
    <NonSerialized()> _
    Private mparent_label As clsLabel
    <NonSerialized()> _
    Private mupdate As Boolean
    <NonSerialized()> _
    Private mupdate_draw As Boolean
    <NonSerialized()> _
    Private mselect As Boolean
#End Region
#Region "ワークフィールドパラメータ"
    ''' <summary>
    ''' Screen geometry and hit-test regions are worked out at run time and never serialized.
    ''' </summary>
    <NonSerialized()> _
    Private marea_o As Rectangle
    <NonSerialized()> _
    Private marea_i As Rectangle
    <NonSerialized()> _
    Private marea_pt As Point()
    <NonSerialized()> _
    Private mregion_o As Region
    <NonSerialized()> _
    Private mregion_i As Region
    <NonSerialized()> _
    Private marea_gh As Rectangle()
#End Region
#Region "キャッシュパラメータ(描画参照)"
    ''' <summary>
    ''' Values remembered from the last draw. mdraw_flag decides whether field_draw_barcode may
    ''' reuse mbitmap_buffer.
    ''' </summary>
    <NonSerialized()> _
    Private mfont_notfound As String
    <NonSerialized()> _
    Private mdraw_layout As clsLayout
    <NonSerialized()> _
    Private mdraw_bounds As Rectangle
    <NonSerialized()> _
    Private mdraw_scale As PointF
    <NonSerialized()> _
    Private mdraw_backcolor As Color
    <NonSerialized()> _
    Private mdraw_flag As enDrawFlag
    <NonSerialized()> _
    Private mscaled_location As Point
    <NonSerialized()> _
    Private mscaled_size As Size
#End Region
#Region "キャッシュイメージ(画像のみ)"
    ''' <summary>
    ''' Rendered bitmap cache. field_draw_barcode disposes and replaces it whenever the field is
    ''' drawn again.
    ''' </summary>
    <NonSerialized()> _
    Private mbitmap_buffer As Bitmap
#End Region
#End Region
#Region "拡張変数"

    ''' <summary>値コピー元フィールド名称</summary>
    Private _ValueCopyFieldName As String
    ''' <summary>
    ''' フィールドのアウトラインカラー
    ''' </summary>
    Private _FieldOutlineColor As Color
    ''' <summary>
    ''' フィールドのアウトライン太さ
    ''' </summary>
    Private _FieldOutlineBold As Single
    ''' <summary>
    ''' フィールドのアウトライン使用
    ''' </summary>
    Private _FieldOutlineUse As Boolean
    ''' <summary>範囲越えエラー(出力時のみ確認してセットする)</summary>
    Private _AreaOver As Boolean
    ''' <summary>
    ''' Marks that the font could not be found. Unlike mfont_notfound, it has no NonSerialized
    ''' attribute and so is serialized with the field.
    ''' </summary>
    Private _FontNotFound As Boolean
#End Region
#Region "罫線フィールド"
    ''' <summary>
    ''' Grid category for the shape (ruled line) field.
    ''' </summary>
    Private Const CATEGORY_SHAPE As String = "種別 罫線"
#Region "罫線設定"
    ''' <summary>罫線タイプ(固定 2014/07)</summary>
    Private mshape_type As enFieldShapeType
    ''' <summary>罫線線幅(mm)</summary>
    Private mline_bold As Single
    ''' <summary>罫線の種類</summary>
    Private mline_style As DashStyle
    ''' <summary>罫線パターン配列</summary>
    Private mline_pattern As Integer()
    ''' <summary>罫線開始キャップスタイル</summary>
    Private mline_startcap As LineCap
    ''' <summary>罫線終了キャップスタイル</summary>
    Private mline_endcap As LineCap
    ''' <summary>複数罫線の接続スタイル</summary>
    Private mline_join As LineJoin
#End Region
#End Region
#Region "画像フィールド"
    ''' <summary>
    ''' Grid category for the image field.
    ''' </summary>
    Private Const CATEGORY_IMAGE As String = "種別 画像"
    ''' <summary>
    ''' Step value for image outlines, stored with the field.
    ''' </summary>
    Private _OutlineImageStep As Integer
#End Region
#Region "画像フィールド設定"
    ''' <summary>画像ファイル名(フルパス)</summary>
    Private mimage_file As String
    ''' <summary>画像イメージのバイナリー</summary>
    Private mimage_memory As Byte()
    ''' <summary>画像の幅と高さ原寸法</summary>
    Private mimage_size As SizeF
#End Region
#Region "画像フィールドイメージ"
    ''' <summary>画像フィールドのイメージ</summary>
    <NonSerialized()> _
    Private mimage As Image
#End Region
#Region "組イメージフィールド"
    ''' <summary>
    ''' Grid category for the grid-image field.
    ''' </summary>
    Private Const CATEGORY_GRIDIMAGE As String = "種別 組画像"
#Region "組イメージ設定"
    ''' <summary>データベースフィールド名称</summary>
    Private mgrid_fullname As String
    ''' <summary>データベースフィールド名称</summary>
    Private mgrid_name As String
    ''' <summary>データベースグループ名称</summary>
    Private mgrid_group As String
    ''' <summary>組イメージの大きさ(mm)</summary>
    Private mgrid_isize As SizeF
    ''' <summary>組イメージの隙間(mm)</summary>
    Private mgrid_gap As PointF
    ''' <summary>組イメージ大きさを等間隔扱い</summary>
    Private mgrid_equ As Boolean
    ''' <summary>組イメージがワークエリアを越える場合詰める</summary>
    Private mgrid_shrink As Boolean
    ''' <summary>組イメージのカラム個数</summary>
    Private mgrid_col As Integer
    ''' <summary>組イメージキー桁数(0=非固定)</summary>
    Private mgrid_keydigit As Integer
    ''' <summary>組イメージのキー範囲[CrLf]</summary>
    Private mgrid_keycrlf As Boolean
    ''' <summary>組イメージの自動空白フィルタ</summary>
    Private mgrid_spacecut As Boolean
    ''' <summary>
    ''' Kept next to mgrid_spacecut and persisted the same way.
    ''' </summary>
    Private mgrid_undefcut As Boolean
    ''' <summary>組イメージ作成時にレイアウトを重ねる指定</summary>
    Private mgrid_overlay As enGridOverlay
    ''' <summary>組イメージのキー</summary>
    Private mgrid_keytext As String
#End Region
#Region "組イメージワーク"
    ''' <summary>組イメージオープンリスト</summary>
    <NonSerialized()> _
    Private mgrid_image_list As clsImageList
    ''' <summary>セル計算後の組メージセルサイズ(099_02テキストブラシの参照用) </summary>
    <NonSerialized()> _
    Private mgrid_csize As SizeF
    ''' <summary>組イメージキー表示用(0=タイトル,1=キー1, n=キーm)  </summary>
    <NonSerialized()> _
    Private mgrid_keydisp As List(Of String())
    ''' <summary>組イメージキー編集用(0=キー0-1, 1=キー1-2, n=キーn, n+1=EOF)  </summary>
    <NonSerialized()> _
    Private mgrid_keyedit As List(Of String())
    ''' <summary>組イメージ取得キーから作成したイメージ保持バッファ</summary>
    <NonSerialized()> _
    Private mgrid_bitmap As Bitmap()
#End Region
#End Region
#Region "RDBテーブル参照フィールド"
    ''' <summary>
    ''' Table reference settings are plain strings and numbers, so they serialize together with the
    ''' field.
    ''' </summary>
    Private mimp_itemname As String
    Private mnum_varname As String
    Private mtable_use As Boolean
    Private mtable_fullname As String
    Private mtable_name As String
    Private mtable_sheet As String
    Private mtable_encode As String
    Private mtable_codepage As Integer
    Private mtable_column As String
    Private mtable_key_column As String
    Private mtable_key_text As String
#Region "編集用変数"
    ''' <summary>
    ''' Edit-time value and error text; unlike the NonSerialized fields, these are persisted.
    ''' </summary>
    Private mtable_value As String
    Private mtable_error As String
#End Region
    Private mword_name As String
    Private mword_code As String
    Private mselect_sheet_names As String()
    Private mselect_column_names As String()
    Private mselect_key_values As String()
#Region "データソース作成パラメータ(共通)"
    ''' <summary>
    ''' The loaded import data is runtime only and is excluded from serialization.
    ''' </summary>
    <NonSerialized()> _
    Private mtable_data As clsImportData
#End Region
#End Region
#Region "RFIDフィールド"
    ''' <summary>
    ''' RFID settings, almost all kept as strings and persisted with the field.
    ''' </summary>
    Private mrfid_access_password As String
    Private mrfid_kill_password As String
    Private mrfid_epc As String
    Private mrfid_tid As String
    Private mrfid_user As String
    Private mrfid_reserved As String
    Private mrfid_epc_address As String
    Private mrfid_tid_address As String
    Private mrfid_user_address As String
    Private mrfid_reserved_address As String
    Private mrfid_epc_length As String
    Private mrfid_tid_length As String
    Private mrfid_user_length As String
    Private mrfid_reserved_length As String
    Private mrfid_retry As Integer
    Private mrfid_rfchannel As Integer
    Private mrfid_rt As String
    Private mrfid_it As String
    Private mrfid_cst As String
    Private mrfid_rfl As String
    Private mrfid_txpower As Integer
    ''' <summary>
    ''' Grid categories that split the RFID properties into basic, address, length, import, lock and
    ''' option groups.
    ''' </summary>
    Private Const CATEGORY_RFID As String = "種別 RFID"
    Private Const CATEGORY_RFID_ADDRESS As String = "種別_RFID 書込アドレス"
    Private Const CATEGORY_RFID_LENGTH As String = "種別_RFID 書込サイズ"
    Private Const CATEGORY_RFID_IMPORT As String = "種別_RFID 差込項目"
    Private Const CATEGORY_RFID_LOCK As String = "種別_RFID ロック"
    Private Const CATEGORY_RFID_OPTION As String = "種別_RFID オプション"
    Private Const CATEGORY_RFID_OPTION2 As String = "種別_RFID 拡張設定"
#Region "RFID基本設定"
#End Region
#Region "RFID書込み時お設定 オプション"
#End Region
#End Region
#Region "合成シンボルフィールド"
    ''' <summary>
    ''' Grid categories for the composite symbol field.
    ''' </summary>
    Private Const CATEGORY_SYNTHETIC_SYMBOL As String = "種別 合成シンボル"
    Private Const CATEGORY_SYNTHETIC_SYMBOL_OPTION As String = "種別_合成シンボル オプション"
#Region "合成シンボル設定"

#End Region
#End Region
#Region "文字フィールド"
    ''' <summary>
    ''' Text field layout and format settings, persisted with the field.
    ''' </summary>
    Private mtext_type As enFieldTextType
    Private mtext_direction As enTextDirection
    Private mtext_alignment As clsLayoutFormat.enAlignment
    Private mtext_chargap As Single
    Private mtext_charpitch As Single
    Private mtext_linegap As Single
    Private mtext_lineheight As Single
    Private mtext_format As clsLayoutFormat.enFormat
    Private mtext_format_custom As String
    Private mtext_format_vb6 As String
    Private mtext_convert As clsLayoutFormat.enTextConvert
    Private mtext_trim As Boolean
    Private mtext_autosize As enTextAutosize
    Private mtext_escape As Boolean

    ''' <summary>
    ''' Column count, stored with the text settings.
    ''' </summary>
    Private mtext_column As Integer
    ''' <summary>文字列内にテキスト入力の制御文字を持つ場合</summary>
    Private mtext_string As String
    Private mtext_grid_line As Boolean
    Private mtext_grid_bold As Single
    Private mtext_tabs_format As clsLayoutFormat()
    Private mtext_draw_gdi As Boolean

#Region "禁則処理パラメータ"
    ''' <summary>
    ''' Line-breaking (kinsoku) type and its character sets for the text field.
    ''' </summary>
    Private mtext_kinsoku_type As clsKinsoku.enKinsokuType
    Private mtext_kinsoku_header As String
    Private mtext_kinsoku_trailer As String
    Private mtext_kinsoku_overtrail As String
#End Region
#Region "箇条書き"
    Private mtext_itemize_header As String
    Private mtext_tabs_pix As Single()
    Private mtext_matrix As String(,)
#End Region
    Private mtext_rectangle As Boolean
#Region "文字サイズ計測のキャッシュ"
    ''' <summary>
    ''' Last font and scale used for text measurement, kept so they can be compared on the next
    ''' measurement; never serialized.
    ''' </summary>
    <NonSerialized()> _
    Private mtext_measure_logfont As clsFont.LOGFONT
    <NonSerialized()> _
    Private mtext_measure_font_size As SizeF
    <NonSerialized()> _
    Private mtext_measure_draw_scale As Single
#End Region
    ''' <summary>
    ''' Grid categories for the text field properties: main settings, kinsoku, itemize and fold.
    ''' </summary>
    Private Const CATEGORY_TEXT As String = "種別 文字"
    Private Const CATEGORY_TEXT_KINSOKU As String = "種別_文字 禁則"
    Private Const CATEGORY_TEXT_ITEMIZE As String = "種別_文字 箇条書き"
    Private Const CATEGORY_TEXT_FOLD As String = "種別_文字 2つ折り"

#Region "文字列フィールド用変数"
#End Region

#End Region

End Class
End Namespace
