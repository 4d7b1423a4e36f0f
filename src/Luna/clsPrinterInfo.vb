' Holds the settings for one print target as a serializable object that is edited in a property
' grid: the Windows printer and its raw DEVMODE, the paper size and resolution, how a pattern is
' placed on the label, and the settings for driving CMM label printers directly. Setting
' PrinterName clears the stored DEVMODE and driver name. It then assigns PrinterProperty, whose
' setter runs update_printer to point the PrintDocument at the printer and, for CMM VP printers,
' reload head defaults. The property editor calls GetDevMode to show the driver dialog, then
' copies the paper, DPI and head enables back into the instance. IsCmmVP, IsCmmJP and IsBLP
' classify the printer by substrings of its name or driver name. Defaults are kept partly in
' LunaSetting and partly in an XML file in the user folder, and Duplicate makes deep copies by
' binary serialization.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices.Marshal
Imports VBBarCode4

Imports Luna.clsLabelPrint.clsLabelPrintInfo
Imports System.Runtime.Serialization.Formatters.Binary

Imports System.Drawing.Design
Imports System.ComponentModel

Namespace Luna

''' <summary>
''' Duplicate relies on Serializable. The fields marked NonSerialized, the PrintDocument and the
''' cached clsPrinterCmmDef, are therefore absent from every copy.
''' </summary>
<Serializable, TypeConverter(GetType(PropertyDisplayConverter))> Public Class clsPrinterInfo : Implements IDisposable

    ''' <summary>
    ''' The display names show the values as quarter turns from 0 to 3. Direction1 and Direction2
    ''' reject any value outside Dir0..Dir3.
    ''' </summary>
    <TypeConverter(GetType(EnumDisplayNameConverter))> Public Enum enPrinterDirection As Integer
        <EnumDisplayName("通常")> Dir0 = 0
        <EnumDisplayName("90°")> Dir1
        <EnumDisplayName("180°")> Dir2
        <EnumDisplayName("270°")> Dir3
    End Enum

    ''' <summary>
    ''' The values are written out explicitly, so the stored integers stay the same if the members
    ''' are reordered.
    ''' </summary>
    <TypeConverter(GetType(EnumDisplayNameConverter))> Public Enum enPrinterHead As Integer
        <EnumDisplayName("規定")> HeadDefault = 0
        <EnumDisplayName("１番目")> Head1 = 1
        <EnumDisplayName("２番目")> Head2 = 2
        <EnumDisplayName("３番目")> Head3 = 3
        <EnumDisplayName("４番目")> Head4 = 4
    End Enum

    ''' <summary>
    ''' SaveDefaultValue creates this file under LunaSetting.UserFolderName() and LoadDefaultValue
    ''' reads it back.
    ''' </summary>
    Private Const DefaultSettingFileName As String = "Default_Printer_Setting.xml"
    ''' <summary>
    ''' These texts must equal the literal category strings in the Category attributes below.
    ''' LoadDefaultValue passes CATEGORY_CMM, CATEGORY_CMM1 and CATEGORY_CMM2 to
    ''' clsSettingSerializer.Load, so a renamed constant would no longer match the category written
    ''' on the properties.
    ''' </summary>
    Private Const CATEGORY_PRINTER As String = "プリンター"
    Private Const CATEGORY_PATTERN As String = "パターン 指定"
    Private Const CATEGORY_QUALITY As String = "パターン 展開品質"
    Private Const CATEGORY_CMM As String = "プリンター (CMM)"
    Private Const CATEGORY_CMM1 As String = "プリンター (CMM設定1 VP系)"
    Private Const CATEGORY_CMM2 As String = "プリンター (CMM設定2 JP系)"
    Private Const CATEGORY_BLP As String = "プリンター (CMM設定3 BLP系)"

    ''' <summary>
    ''' Guards Dispose(Boolean) so the PrintDocument is disposed at most once. It is set to True
    ''' even when disposing is False.
    ''' </summary>
    Private disposedValue As Boolean = False

#Region "プリンター基本情報"

    ''' <summary>
    ''' Label being printed. XmlIgnore keeps it out of the XML default file, but the field is not
    ''' NonSerialized, so Duplicate's binary round trip includes it in the serialized graph.
    ''' </summary>
    Private mlabel As clsLabel = Nothing

    ''' <summary>
    ''' BinaryFormatter does not run this constructor. The head array is a serialized field,
    ''' however, so copies made by Duplicate still have their heads.
    ''' </summary>
    Public Sub New()
        GapBLP = 0
        LabelAdjustBLP = 0
        CutAdjustBLP = 0
        CutCountBLP = 0
        CutFeedBLP = 0
        PrtSpeedBLP = 0
        PrtStrobeBLP = 0
        PrtLevelBLP = 0

        ' Four heads, coloured black, red, black and red, are assigned through the HeadInfo setter
        ' so their HeadNo values become 0 to 3. HeadCountFront, HeadCountBack and
        ' HeadInfo1..HeadInfo4 all need this array to exist.
        HeadInfo = {New clsPrinterCmmHead(Color.Black),
                    New clsPrinterCmmHead(Color.Red),
                    New clsPrinterCmmHead(Color.Black),
                    New clsPrinterCmmHead(Color.Red)}
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Only an explicit Dispose releases the managed PrintDocument. The raw DEVMODE
                ' array is dropped on both paths.
                If mprint_doc IsNot Nothing Then
                    mprint_doc.Dispose()
                    mprint_doc = Nothing
                End If
            End If
            mdevmode_raw = New Byte(0) {}
            mdevmode_raw = Nothing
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
    ''' Deep copy by binary round trip: every serializable field, including the head array and the
    ''' raw DEVMODE bytes, is copied rather than shared. Deserialization runs neither the
    ''' constructor nor the field initializers, so the copy's Document is Nothing and PrtDef
    ''' rebuilds its clsPrinterCmmDef on first use. update_printer checks for a missing document,
    ''' but GetDevMode uses Document directly, so a copy that is to reach the driver needs Document
    ''' assigned first.
    ''' </summary>
    Public Function Duplicate() As clsPrinterInfo
        Dim my_clone As clsPrinterInfo = Nothing

        'Serializableが必要
        Using mstream As New System.IO.MemoryStream()
            Dim bf As New BinaryFormatter()

            'シリアル化
            bf.Serialize(mstream, Me)

            'ストリームの位置を初めに戻す
            mstream.Seek(0, IO.SeekOrigin.Begin)

            Dim obj As Object
            obj = bf.Deserialize(mstream)

            ' DirectCast succeeds because the root of the deserialized graph has the same type as
            ' Me.
            my_clone = DirectCast(obj, Luna.clsPrinterInfo)
        End Using

        Return my_clone
    End Function

    ''' <summary>
    ''' Writes the four printer fields directly, which bypasses the PrinterName and CmmPrinterName
    ''' setters. The stored DEVMODE, the driver name, the PrintDocument's printer and the head
    ''' defaults are therefore left as they were. The fallback texts passed here match the field
    ''' initializers.
    ''' </summary>
    Public Sub LoadDefaultValue()
        mprinter_name = LunaSetting.ItemString("DefaultPrinter", "")
        ' CBool accepts the text "True" or "False". A stored value that is neither throws here,
        ' outside the Try below.
        mcmm_direct = CBool(LunaSetting.ItemString("DefaultCmmDirect", "False"))
        mcmm_printer_name = LunaSetting.ItemString("DefaultCmmPrinter", "VP-3000W(12)")
        mcmm_device_name = LunaSetting.ItemString("DefaultCmmDevice", "LPT1")

        ' Loads the XML default file over this instance, passing three category names;
        ' CATEGORY_BLP is not among them. Any failure, including a file that does not exist yet,
        ' is swallowed and leaves the current values in place.
        Try
            Dim file_name As String = IO.Path.Combine(LunaSetting.UserFolderName(), DefaultSettingFileName)
            Using s As New clsSettingSerializer(Of clsPrinterInfo)
                s.Load(file_name, Me, {CATEGORY_CMM, CATEGORY_CMM1, CATEGORY_CMM2})
            End Using
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Counterpart of LoadDefaultValue. The four printer fields go to LunaSetting as strings, and
    ''' CStr gives "True" or "False" for the Boolean, which CBool reads back. The whole object is
    ''' then written to the XML file, and any error during the save is swallowed without a message.
    ''' </summary>
    Public Sub SaveDefaultValue()
        LunaSetting.ItemString("DefaultPrinter") = mprinter_name
        LunaSetting.ItemString("DefaultCmmDirect") = CStr(mcmm_direct)
        LunaSetting.ItemString("DefaultCmmPrinter") = mcmm_printer_name
        LunaSetting.ItemString("DefaultCmmDevice") = mcmm_device_name

        ' CreateDirectory does nothing when the folder already exists, so calling it on every save
        ' is harmless.
        Try
            Dim file_name As String = IO.Path.Combine(LunaSetting.UserFolderName(), DefaultSettingFileName)
            IO.Directory.CreateDirectory(LunaSetting.UserFolderName()) '初回はまだ無い
            Using s As New clsSettingSerializer(Of clsPrinterInfo)
                s.Save(file_name, Me)
            End Using
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>ラベルオブジェクト</summary>
    <System.ComponentModel.Browsable(False), System.Xml.Serialization.XmlIgnore()> _
    Public Property Label() As clsLabel
        Get
            Label = mlabel
        End Get
        Set(ByVal value As clsLabel)
            mlabel = value
        End Set
    End Property

    ''' <summary>
    ''' Windows printer name. IsCmmVP, IsCmmJP, IsBLP and every OpenPrinter call in this class use
    ''' it. While it is empty, the paper drop-down reads no paper sizes.
    ''' </summary>
    Private mprinter_name As String = ""
    ''' <summary>
    ''' Text shown for PrinterProperty. The property editor sets it to the matched paper name and
    ''' otherwise returns the previous text.
    ''' </summary>
    Private mproperty_name As String = ""
#End Region

#Region "テンプレートプリンター設定関係"
    ''' <summary>
    ''' Offers the installed printer names from clsPrinter.GetPrinterNames as a drop-down.
    ''' GetStandardValuesExclusive returns False, so a name that is not in the list can still be
    ''' typed.
    ''' </summary>
    Private Class cls_printer_list_converter : Inherits StringConverter

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Dim cpi_values() As String = clsPrinter.GetPrinterNames()
            Dim values As New System.ComponentModel.TypeConverter.StandardValuesCollection(cpi_values)
            Return values
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class
    ''' <summary>
    ''' Lists the paper names of the current printer from the PrintDocument's
    ''' PrinterSettings.PaperSizes, in that collection's order. context.Instance must be the
    ''' clsPrinterInfo being edited, because it is cast directly.
    ''' </summary>
    Private Class cls_paper_list_converter : Inherits StringConverter
        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function


        Public Overloads Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Dim values As System.ComponentModel.TypeConverter.StandardValuesCollection
            Dim item_id As Integer
            Dim pinfo As clsPrinterInfo = CType(context.Instance, clsPrinterInfo)
            Dim value() As String = Nothing

            ' With no printer name set, the array stays Nothing and no PrinterSettings are read.
            If pinfo.PrinterName.Length > 0 Then
                With pinfo.Document.PrinterSettings
                    ReDim value(.PaperSizes.Count - 1)
                    For item_id = 0 To .PaperSizes.Count - 1
                        value(item_id) = .PaperSizes.Item(item_id).PaperName
                    Next

                End With
            End If
            values = New System.ComponentModel.TypeConverter.StandardValuesCollection(value)
            Return values
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>プリンターのプロパティ編集</summary>
    Public Class clsPrinterPropertyEditor : Inherits UITypeEditor
        ''' <summary>
        ''' Modal makes the grid show a button that runs EditValue, not a drop-down.
        ''' </summary>
        Public Overloads Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        ''' <summary>
        ''' Shows the printer driver's dialog through GetDevMode on the instance being edited. When
        ''' the dialog succeeds, it copies the paper name, the size in mm, the DPI and, for CMM VP,
        ''' the head enables into that instance, then returns the new PrinterProperty text.
        ''' </summary>
        Public Overloads Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            Dim dev As GDI.DEVMODE
            Dim pinfo As clsPrinterInfo
            Dim paper_name As String
            Dim editor_service As System.Windows.Forms.Design.IWindowsFormsEditorService = _
                CType(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), System.Windows.Forms.Design.IWindowsFormsEditorService)
            ' Without the Windows Forms editor service, the value is returned unchanged and no
            ' dialog is shown.
            If editor_service Is Nothing Then
                Return value
            End If

            dev = Nothing
            pinfo = CType(context.Instance, clsPrinterInfo)
            ' The default result is the current text, so a failed dialog, or one whose paper
            ' matches no PaperSize, leaves PrinterProperty's text as it was.
            paper_name = String.Copy(pinfo.PrinterProperty)
            ' GetDevMode fills dev and refreshes the stored raw DEVMODE and driver name only when
            ' the driver call returns 1. Any other result skips everything inside this If.
            If pinfo.GetDevMode(Form.ActiveForm.Handle, dev) Then
                Dim last_cursor As Cursor = Cursor.Current
                Cursor.Current = Cursors.WaitCursor
                Dim paper_kind As Integer
                Dim paper_size As SizeF
                Dim item_id As Integer
                With pinfo
                    ' DEVMODE paper sizes are in tenths of a millimetre. For example, dmPaperWidth
                    ' 2100 and dmPaperLength 2970 give a starting size of 210 x 297 mm.
                    paper_size = New SizeF(dev.dmPaperWidth / 10.0F, dev.dmPaperLength / 10.0F)
                    paper_kind = dev.dmPaperSize
                    With .Document.PrinterSettings
                        ' Looks for the PaperSize whose RawKind equals the DEVMODE paper number.
                        ' The first match sets PaperName and the returned text. With no match,
                        ' PaperName is left unchanged and the DEVMODE size is kept.
                        For item_id = 0 To .PaperSizes.Count - 1
                            With .PaperSizes(item_id)
                                If .RawKind = paper_kind Then
                                    pinfo.PaperName = .PaperName
                                    ' For paper numbers up to 118, the size is taken from the
                                    ' PaperSize entry, converted with clsPrinter.InchToMm and
                                    ' rounded to whole millimetres. Above 118, the tenths-of-mm
                                    ' values from the DEVMODE stay.
                                    If paper_kind <= 118 Then
                                        paper_size.Width = CSng(Math.Round(clsPrinter.InchToMm(.Width)))
                                        paper_size.Height = CSng(Math.Round(clsPrinter.InchToMm(.Height)))
                                    End If
                                    paper_name = .PaperName
                                    Exit For
                                End If
                            End With
                        Next
                    End With
                    ' In landscape, width and height are swapped so PaperWidth and PaperHeight
                    ' describe the page as printed.
                    If dev.dmOrientation = GDI.DEVMODE.DMORIENT_LANDSCAPE Then
                        clsShared.Swap(Of Single)(paper_size.Width, paper_size.Height)
                    End If
                    .PaperWidth = paper_size.Width
                    .PaperHeight = paper_size.Height
                    ' Only the vertical resolution is stored, as PrinterDpi.
                    .PrinterDpi = dev.dmYResolution
                    ' Heads 2 to 4 are read as 32-bit integers at fixed byte offsets of the full
                    ' raw DEVMODE, and nonzero means enabled. This needs a raw DEVMODE of at least
                    ' 504 bytes. Head 1 is not read here.
                    If .IsCmmVP() Then
                        .HeadInfo2.HeadEnable = Not (BitConverter.ToInt32(.Devmode, 492) = 0)
                        .HeadInfo3.HeadEnable = Not (BitConverter.ToInt32(.Devmode, 496) = 0)
                        .HeadInfo4.HeadEnable = Not (BitConverter.ToInt32(.Devmode, 500) = 0)
                    End If
                End With
                ' Restores the cursor that was current before the wait cursor was shown.
                Cursor.Current = last_cursor
            End If
            ' This string becomes the new PrinterProperty value. Assigning it runs update_printer,
            ' which keeps the head enables just read while the DEVMODE is held.
            Return paper_name
        End Function
    End Class

    ''' <summary>プリンター名</summary>
    <Description("出力プリンター名"), TypeConverter(GetType(cls_printer_list_converter)), Luna.PropertyDisplayName("名前"), Category(CATEGORY_PRINTER)> _
    Public Property PrinterName() As String
        Get
            PrinterName = mprinter_name
        End Get
        Set(ByVal value As String)
            mprinter_name = value
            ' The old driver's DEVMODE and driver name must be cleared before PrinterProperty is
            ' assigned. Its setter runs update_printer, and update_cmm_printer reloads VP head
            ' defaults only while the raw DEVMODE is Nothing. Clearing the driver name also makes
            ' the IsCmm checks judge by the new name alone.
            mdevmode_raw = Nothing
            mdriver_name = ""
            Me.PrinterProperty = ""
        End Set
    End Property

    ''' <summary>プリンターの状態</summary>
    <Category(CATEGORY_PRINTER), Editor(GetType(clsPrinterPropertyEditor), GetType(UITypeEditor)), Description("プリンターのプロパティ"), Luna.PropertyDisplayName("プロパティ")> _
    Public Property PrinterProperty As String
        Get
            PrinterProperty = mproperty_name
        End Get
        Set(ByVal value As String)
            ' Every assignment runs update_printer, including the empty text from the PrinterName
            ' setter and the paper name returned by the property editor.
            mproperty_name = value
            update_printer()
        End Set
    End Property

    ''' <summary>
    ''' Paper name as listed in the printer's PaperSizes. The property editor sets it, and
    ''' update_cmm_printer passes it to cls_cmm_info_cache.GetHeadDefault.
    ''' </summary>
    Private mpaper_name As String = ""

    ''' <summary>用紙の選択</summary>
    <Description("用紙の選択"), TypeConverter(GetType(cls_paper_list_converter)), Luna.PropertyDisplayName("用紙"), _
    Browsable(False), Category(CATEGORY_PRINTER)> _
    Public Property PaperName As String
        Get
            PaperName = mpaper_name
        End Get
        Set(ByVal value As String)
            mpaper_name = value
        End Set
    End Property

    ''' <summary>用紙の幅</summary>
    <Description("用紙の横サイズ"), Luna.PropertyDisplayName("サイズ横(mm)"), Category(CATEGORY_PRINTER), [ReadOnly](True)> _
    Public Property PaperWidth As Single
        Get
            ' ReadOnly only affects the property grid. EditValue writes this value in millimetres
            ' from the driver's paper size.
            PaperWidth = mpaper_size_mm.Width
        End Get
        Set(ByVal value As Single)
            mpaper_size_mm.Width = value
        End Set
    End Property

    ''' <summary>用紙の高さ</summary>
    <Description("用紙の縦サイズ"), Category(CATEGORY_PRINTER), [ReadOnly](True), Luna.PropertyDisplayName("サイズ縦(mm)")> _
    Public Property PaperHeight As Single
        Get
            PaperHeight = mpaper_size_mm.Height
        End Get
        Set(ByVal value As Single)
            mpaper_size_mm.Height = value
        End Set
    End Property

    ''' <summary>
    ''' Width and height in mm as printed. For landscape, the property editor has already swapped
    ''' them.
    ''' </summary>
    Private mpaper_size_mm As SizeF              '用紙の大きさ(mm)
    Private mprinter_dpi As Single = 0          '印刷解像度
    ''' <summary>
    ''' Last PRINTER_INFO_2 read by GetDevMode. Only its driver name is used in this class.
    ''' </summary>
    Private mprinter_info2 As API.PRINTER_INFO_2
    ''' <summary>
    ''' NonSerialized, so binary copies have no PrintDocument. update_printer and Dispose check it
    ''' for Nothing before use.
    ''' </summary>
    <NonSerialized()> Private mprint_doc As New System.Drawing.Printing.PrintDocument

    ''' <summary>印刷解像度</summary>
    <Category(CATEGORY_PRINTER), Luna.PropertyDisplayName("解像度(DPI)"), [ReadOnly](True), Description("印刷解像度")> _
    Public Property PrinterDpi As Single
        Get
            PrinterDpi = mprinter_dpi
        End Get
        Set(ByVal value As Single)
            mprinter_dpi = value
        End Set
    End Property

    ''' <summary>プリンター設定情報</summary>
    <Category(CATEGORY_PRINTER), Luna.PropertyDisplayName("設定情報"), Browsable(False)> _
    Public Property Devmode As Byte()
        Get
            Devmode = mdevmode_raw
        End Get
        Set(ByVal value As Byte())
            mdevmode_raw = value
        End Set
    End Property

    ''' <summary>ドライバー名</summary>
    <Luna.PropertyDisplayName("ドライバー名"), Category(CATEGORY_PRINTER), Browsable(False)> _
    Public Property DriverName As String
        Get
            DriverName = mdriver_name
        End Get
        Set(ByVal value As String)
            mdriver_name = value
        End Set
    End Property

    ''' <summary>印刷ドキュメント</summary>
    <Browsable(False), System.Xml.Serialization.XmlIgnore(), Category(CATEGORY_PRINTER)> _
    Public Property Document As System.Drawing.Printing.PrintDocument
        Get
            Document = mprint_doc
        End Get
        Set(ByVal value As System.Drawing.Printing.PrintDocument)
            mprint_doc = value
        End Set
    End Property

    ''' <summary>
    ''' Anti-aliasing is on by default for both shapes and text.
    ''' </summary>
    Private msmoothing_mode As Drawing2D.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
    Private mtext_rendering_hint As Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit

    ''' <summary>スムージング指定</summary>
    <Description("描画のスムージング指定"), Category("パターン 展開品質"), Luna.PropertyDisplayName("スムージング")> _
    Public Property SmoothingMode As Drawing2D.SmoothingMode
        Get
            SmoothingMode = msmoothing_mode
        End Get
        Set(ByVal value As Drawing2D.SmoothingMode)
            msmoothing_mode = value
        End Set
    End Property

    ''' <summary>テキスト展開方法</summary>
    <Description("テキスト描画の展開方法指定"), Category("パターン 展開品質"), Luna.PropertyDisplayName("テキスト展開")> _
    Public Property TextRenderingHint As System.Drawing.Text.TextRenderingHint
        Get
            TextRenderingHint = mtext_rendering_hint
        End Get
        Set(ByVal value As System.Drawing.Text.TextRenderingHint)
            mtext_rendering_hint = value
        End Set
    End Property

    ''' <summary>CMMプリンターかどうか</summary>
    Public Function IsCmm() As Boolean
        ' True when either the VP or the JP test matches. IsBLP is a separate check and is not
        ' included.
        Return IsCmmVP() OrElse IsCmmJP()
    End Function

    ''' <summary>CMM VP系プリンターかどうか</summary>
    Public Function IsCmmVP() As Boolean
        ' Case-sensitive substring test, first on the printer name and then on the driver name
        ' that GetDevMode reads. Before GetDevMode succeeds, or after PrinterName clears the
        ' driver name, only the printer name counts. For example, "Label CMM VP-3000" matches but
        ' "cmm vp-3000" does not.
        If mprinter_name.Contains("CMM VP") Then
            Return True
        End If
        If mdriver_name.Contains("CMM VP") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>CMM JP系プリンターかどうか</summary>
    Public Function IsCmmJP() As Boolean
        If mprinter_name.Contains("CMM JP") Then
            Return True
        End If
        If mdriver_name.Contains("CMM JP") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>BLP系プリンターかどうか</summary>
    Public Function IsBLP() As Boolean
        If mprinter_name.Contains("BLP-777") Then
            Return True
        End If
        If mdriver_name.Contains("BLP-777") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Keeps the PrintDocument on the current printer and, for CMM printers with no DEVMODE read
    ''' yet, reloads the model's head defaults. It is called on every PrinterProperty assignment.
    ''' </summary>
    Private Sub update_printer()
        If mprint_doc IsNot Nothing Then
            With mprint_doc
                .PrinterSettings.PrinterName = mprinter_name
            End With
        End If
        If IsCmm() Then
            update_cmm_printer()
        End If
    End Sub

    ''' <summary>
    ''' Three face indexes: 0 is the front face (LabelFace1), 1 is the back face (LabelFace2) and 2
    ''' is the title face (TitleFace), which starts at -1. LabelFace replaces the whole array, so
    ''' any array assigned there needs at least three entries.
    ''' </summary>
    Private mlabel_face() As Integer = New Integer() {0, 1, -1}
    Private mtitle_style As clsLabelPrint.clsLabelPrintInfo.enPrinterTitle = clsLabelPrint.clsLabelPrintInfo.enPrinterTitle.No
    Private mlabel_bgimage As Boolean = False
    Private mlabel_numbering As Boolean = False
    ''' <summary>パターンの配置</summary>
    Private mlabel_alignment As clsLayoutFormat.enAlignment = clsLayoutFormat.enAlignment.CenterTop
    ''' <summary>パターンの配置調整オフセット</summary>
    Private mlabel_offset As PointF = PointF.Empty

    ''' <summary>
    ''' Filled only by GetDevMode from PRINTER_INFO_2 and cleared by the PrinterName setter.
    ''' </summary>
    Private mdriver_name As String = ""
    ''' <summary>
    ''' Full DEVMODE bytes for the current printer, including the driver's private part. It is
    ''' Nothing until GetDevMode succeeds, and it becomes Nothing again when PrinterName changes or
    ''' when GetDevMode throws.
    ''' </summary>
    Private mdevmode_raw() As Byte = Nothing

    ''' <summary>ラベル面選択</summary>
    <System.ComponentModel.TypeConverterAttribute(GetType(clsLabel.clsFaceSelectConverter)), Luna.PropertyDisplayName("表印刷面選択"), Description("片面機の印刷面または両面機で表に印刷する面を指定します"), Category("パターン 指定"), System.Xml.Serialization.XmlIgnore()> _
    Public Property LabelFace1() As Integer
        Get
            ' LabelFace1 and LabelFace2 are XmlIgnore. Their values are persisted through the
            ' LabelFace array.
            LabelFace1 = mlabel_face(0)
        End Get
        Set(ByVal value As Integer)
            mlabel_face(0) = value
        End Set
    End Property

    ''' <summary>ラベル面選択</summary>
    <System.ComponentModel.TypeConverterAttribute(GetType(clsLabel.clsFaceSelectConverterAllowNoSelect)), Luna.PropertyDisplayName("裏印刷面選択"), Description("両面機で裏に印刷する面を指定します"), Category("パターン 指定"), System.Xml.Serialization.XmlIgnore()> _
    Public Property LabelFace2() As Integer
        Get
            LabelFace2 = mlabel_face(1)
        End Get
        Set(ByVal value As Integer)
            mlabel_face(1) = value
        End Set
    End Property

    ''' <summary>タイトルラベルモード</summary>
    <Description("タイトルラベルを印刷するかどうか指定します"), Category("パターン 指定"), Luna.PropertyDisplayName("タイトル印刷")> _
    Public Property TitleStyle As clsLabelPrint.clsLabelPrintInfo.enPrinterTitle
        Get
            TitleStyle = mtitle_style
        End Get
        Set(ByVal value As clsLabelPrint.clsLabelPrintInfo.enPrinterTitle)
            mtitle_style = value
        End Set
    End Property

    ''' <summary>ラベル面選択</summary>
    <System.ComponentModel.TypeConverterAttribute(GetType(clsLabel.clsFaceSelectConverterAllowNoSelect)), Luna.PropertyDisplayName("タイトル印刷面"), Description("タイトルラベル用の面を指定します"), Category("パターン 指定")> _
    Public Property TitleFace() As Integer
        Get
            TitleFace = mlabel_face(2)
        End Get
        Set(ByVal value As Integer)
            mlabel_face(2) = value
        End Set
    End Property

    ''' <summary>ラベル面配列</summary>
    <Browsable(False)> _
    Public Property LabelFace() As Integer()
        Get
            LabelFace = mlabel_face
        End Get
        Set(ByVal value As Integer())
            mlabel_face = value
        End Set
    End Property

    ''' <summary>背景画像印刷</summary>
    <b("する", "しない"), TypeConverter(GetType(clsBooleanTextConverter)), Luna.PropertyDisplayName("背景画像印刷"), Description("版出力時に背景画像とマスクを表示"), Category("パターン 指定"), Browsable(True)> _
    Public Property LabelBgImageVisible As Boolean
        Get
            LabelBgImageVisible = mlabel_bgimage
        End Get
        Set(ByVal value As Boolean)
            mlabel_bgimage = value
        End Set
    End Property

    ''' <summary>ナンバリング</summary>
    <b("する", "しない"), TypeConverter(GetType(clsBooleanTextConverter)), Luna.PropertyDisplayName("ナンバリング"), Description("単独印刷でナンバリングを行います"), Category("パターン 指定")> _
    Public Property LabelNumbering As Boolean
        Get
            LabelNumbering = mlabel_numbering
        End Get
        Set(ByVal value As Boolean)
            mlabel_numbering = value
        End Set
    End Property

    ''' <summary>パターンの配置</summary>
    <Luna.PropertyDisplayName("位置揃え"), Description("パターンの印字位置揃え"), Category("パターン 指定")> _
    Public Property LabelAlignment As clsLayoutFormat.enAlignment
        Get
            LabelAlignment = mlabel_alignment
        End Get
        Set(ByVal value As clsLayoutFormat.enAlignment)
            mlabel_alignment = value
        End Set
    End Property


    ''' <summary>パターンの配置調整オフセット(X)</summary>
    <Description("パターンの印字横位置オフセット"), Category("パターン 指定"), Luna.PropertyDisplayName("横オフセット(mm)"), System.Xml.Serialization.XmlIgnore()> _
    Public Property LabelOffsetX As Single
        Get
            ' The getter rounds to one decimal but the setter stores the exact value. For example,
            ' 2.46 reads back as 2.5, while LabelOffset keeps 2.46.
            LabelOffsetX = CSng(Math.Round(mlabel_offset.X, 1))
        End Get
        Set(ByVal value As Single)
            mlabel_offset.X = value
        End Set
    End Property
 
    ''' <summary>パターンの配置調整オフセット(Y)</summary>
    <Description("パターンの印字縦位置オフセット"), Category("パターン 指定"), Luna.PropertyDisplayName("縦オフセット(mm)"), System.Xml.Serialization.XmlIgnore()> _
    Public Property LabelOffsetY As Single
        Get
            LabelOffsetY = CSng(Math.Round(mlabel_offset.Y, 1))
        End Get
        Set(ByVal value As Single)
            mlabel_offset.Y = value
        End Set
    End Property
  
    ''' <summary>パターンの配置調整オフセット</summary>
    <Luna.PropertyDisplayName("オフセット(mm)"), Description("パターンの印字位置オフセット揃え"), Category("パターン 指定"), Browsable(False)> _
    Public Property LabelOffset As PointF
        Get
            ' Hidden and not XmlIgnore, unlike LabelOffsetX and LabelOffsetY, so this unrounded
            ' point is the form the offset is persisted in.
            LabelOffset = mlabel_offset
        End Get
        Set(ByVal value As PointF)
            mlabel_offset = value
        End Set
    End Property
 

#End Region


#Region "プリンター用紙情報"

    ''' <summary>プリンター印刷情報構造体取得</summary>
    Public Function GetDevMode(ByVal hWnd As IntPtr, ByRef dev As GDI.DEVMODE) As Boolean
        ' Shows the driver's document properties dialog, seeded with the stored DEVMODE. When the
        ' call returns 1, it stores the full DEVMODE bytes, marshals their public part into dev,
        ' records the driver name and returns True. Any other result returns False and leaves the
        ' stored bytes, the driver name and dev unchanged. An exception also returns False and
        ' clears the stored bytes.
        Dim hDevModeIn As IntPtr = IntPtr.Zero
        Dim hDevModeOut As IntPtr = IntPtr.Zero
        Dim hPrinter As IntPtr = IntPtr.Zero
        Dim lastCursor As System.Windows.Forms.Cursor
        Dim returnVal As Boolean = False
        Dim pi2_size As Integer
        Dim pi2_value As Integer
        lastCursor = System.Windows.Forms.Cursor.Current

        Try
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            With mprint_doc
                .PrinterSettings.PrinterName = Me.mprinter_name
                ' Both buffers have the driver's full DEVMODE size, not SizeOf(DEVMODE), so the
                ' driver's private data fits. Copying the stored bytes into the input buffer makes
                ' the dialog start from the previous settings. The stored array must not be longer
                ' than this size, which holds while it came from this same printer.
                hDevModeIn = AllocHGlobal(DevModeSize(Me.mprinter_name))
                If Me.mdevmode_raw IsNot Nothing Then
                    Copy(mdevmode_raw, 0, hDevModeIn, mdevmode_raw.Length)
                End If
                hDevModeOut = AllocHGlobal(DevModeSize(Me.mprinter_name))
            End With

            ' The printer is opened after the buffers are allocated. If opening fails, Finally
            ' frees both buffers and calls ClosePrinter with the zero handle.
            If API.OpenPrinter(Me.mprinter_name, hPrinter, IntPtr.Zero) = False Then
                Throw New Exception(clsMessage.Text("OpenPrinter 失敗"))
            Else
                ' The wait cursor is removed before the dialog call.
                Cursor.Current = lastCursor
                If API.DocumentProperties(hWnd, hPrinter, mprinter_name, hDevModeOut, hDevModeIn, 14) = 1 Then
                    ' The stored array is resized to the size DocumentProperties reports when both
                    ' buffers are zero, which is also how DevModeSize sized the buffers above. It
                    ' is then refilled from the output buffer.
                    ReDim mdevmode_raw(API.DocumentProperties(IntPtr.Zero, hPrinter, mprinter_name, IntPtr.Zero, IntPtr.Zero, 0) - 1) '←構造体サイズの取得
                    Copy(hDevModeOut, mdevmode_raw, 0, mdevmode_raw.Length)
                    '---Buffer の中身から構造体に変換する
                    Dim sz As Integer = SizeOf(GetType(GDI.DEVMODE))
                    Dim buf As IntPtr = AllocHGlobal(sz)
                    Copy(mdevmode_raw, 0, buf, sz)
                    dev = CType(PtrToStructure(buf, GetType(GDI.DEVMODE)), GDI.DEVMODE)
                    FreeHGlobal(buf)

                    'プリンター情報の取得
                    API.GetPrinter(hPrinter, 2, IntPtr.Zero, 0, pi2_size)
                    If pi2_size > 0 Then
                        Dim pi2 As IntPtr = AllocHGlobal(pi2_size)
                        If API.GetPrinter(hPrinter, 2, pi2, pi2_size, pi2_value) Then
                            mprinter_info2 = CType(PtrToStructure(pi2, GetType(API.PRINTER_INFO_2)), API.PRINTER_INFO_2)
                            ' The driver name lets IsCmmVP, IsCmmJP and IsBLP recognise a printer
                            ' whose queue name lacks the model text.
                            mdriver_name = mprinter_info2.pDriverName
                        End If
                        FreeHGlobal(pi2)
                    End If

                    returnVal = True
                End If
            End If
        Catch ex As Exception
            ' Discarding the stored DEVMODE means the next call does not seed the input buffer
            ' from it.
            mdevmode_raw = Nothing
        Finally
            ' Finally runs on every path. Marshal.FreeHGlobal ignores IntPtr.Zero, so buffers that
            ' were never allocated cause no error here.
            FreeHGlobal(hDevModeIn)
            FreeHGlobal(hDevModeOut)
            API.ClosePrinter(hPrinter)
            System.Windows.Forms.Cursor.Current = lastCursor
        End Try
        Return returnVal
    End Function

    ''' <summary>プリンター印刷情報構造体取得</summary>
    Public Function GetDevMode() As IntPtr
        ' Variant with no dialog. It prepares the same two buffers from the stored DEVMODE and
        ' calls DocumentProperties with no parent window and a different mode value. On result 1
        ' it returns the unmanaged output buffer. The stored array, the driver name and the cursor
        ' are not touched, and an exception is swallowed and treated as failure.
        Dim hDevModeIn As IntPtr = IntPtr.Zero
        Dim hDevModeOut As IntPtr = IntPtr.Zero
        Dim hPrinter As IntPtr = IntPtr.Zero
        Dim returnVal As Boolean = False

        Try
            With mprint_doc
                .PrinterSettings.PrinterName = Me.mprinter_name
                hDevModeIn = AllocHGlobal(DevModeSize(Me.mprinter_name))
                If Me.mdevmode_raw IsNot Nothing Then
                    Copy(mdevmode_raw, 0, hDevModeIn, mdevmode_raw.Length)
                End If
                hDevModeOut = AllocHGlobal(DevModeSize(Me.mprinter_name))
            End With

            If API.OpenPrinter(Me.mprinter_name, hPrinter, IntPtr.Zero) = False Then
                Throw New Exception(clsMessage.Text("OpenPrinter 失敗"))
            Else
                If API.DocumentProperties(IntPtr.Zero, hPrinter, mprinter_name, hDevModeOut, hDevModeIn, 10) = 1 Then
                    returnVal = True
                End If
            End If
        Catch ex As Exception
        Finally
            ' Only the input buffer and the printer handle are released here. What happens to the
            ' output buffer depends on returnVal below.
            FreeHGlobal(hDevModeIn)
            API.ClosePrinter(hPrinter)
        End Try
        ' On failure the output buffer is freed and zero returned. Otherwise the caller owns the
        ' returned memory.
        If Not returnVal Then
            FreeHGlobal(hDevModeOut)
            hDevModeOut = IntPtr.Zero
        End If
        Return hDevModeOut
    End Function

    ''' <summary>プリンターの DEVMODE のバイト数(ドライバー固有部分を含む)、取得できないときは 0</summary>
    Public Shared Function DevModeSize(ByVal printerName As String) As Integer
        ' Each call opens and closes its own printer handle, so every call of GetDevMode opens the
        ' printer twice more just for sizing.
        Dim hPrinter As IntPtr = IntPtr.Zero
        If Not API.OpenPrinter(printerName, hPrinter, IntPtr.Zero) Then Return 0
        DevModeSize = API.DocumentProperties(IntPtr.Zero, hPrinter, printerName, IntPtr.Zero, IntPtr.Zero, 0)
        API.ClosePrinter(hPrinter)
    End Function

    ''' <summary>
    ''' Shared lookup by printer name, independent of any instance. It throws a Win32Exception with
    ''' the last Win32 error when the printer cannot be opened or the second GetPrinter fails. It
    ''' throws a plain exception when the size query reports no bytes. After a successful open,
    ''' Finally closes the handle and frees the buffer on every path, and the structure has already
    ''' been copied out by PtrToStructure before that.
    ''' </summary>
    Shared Function GetPrinterInfo(ByVal printerName As String) As API.PRINTER_INFO_2
        Dim hPrinter As IntPtr
        Dim printer_info As API.PRINTER_INFO_2

        If Not API.OpenPrinter(printerName, hPrinter, IntPtr.Zero) Then
            Throw New Win32Exception(System.Runtime.InteropServices.Marshal.GetLastWin32Error())
        End If

        Dim printer_info_ptr As IntPtr = IntPtr.Zero
        Dim pi2_size As Integer
        Dim pi2_value As Integer
        Try
            API.GetPrinter(hPrinter, 2, IntPtr.Zero, 0, pi2_size)
            If pi2_size <= 0 Then
                Throw New Exception(clsMessage.Text("GetPrinter 失敗"))
            End If
            printer_info_ptr = AllocHGlobal(pi2_size)
            If Not API.GetPrinter(hPrinter, 2, printer_info_ptr, pi2_size, pi2_value) Then
                Throw New Win32Exception(System.Runtime.InteropServices.Marshal.GetLastWin32Error())
            End If
            printer_info = CType(PtrToStructure(printer_info_ptr, GetType(API.PRINTER_INFO_2)), API.PRINTER_INFO_2)
            Return printer_info
        Finally
            API.ClosePrinter(hPrinter)
            FreeHGlobal(printer_info_ptr)
        End Try
    End Function

#End Region

#Region "プリンターのセットアップ"

    ''' <summary>モトのプリンターCMD直接出力指定</summary>
    Private mcmm_direct As Boolean = False

    ''' <summary>モトのプリンター名</summary>
    Private mcmm_printer_id As Integer = 0
    ''' <summary>
    ''' Model name for direct output, looked up by clsPrinterCmmDef. LoadDefaultValue falls back to
    ''' this same text.
    ''' </summary>
    Private mcmm_printer_name As String = "VP-3000W(12)"

    ''' <summary>モトのプリンターの出力先</summary>
    Private mcmm_device_name As String = "LPT1"

    ''' <summary>2値化閾値 mcmm_bwthresh < 0 の場合は環境設定値に従う</summary>
    Private mcmm_bwthresh As Single = 0.8F
    ''' <summary>ラベルのギャップ</summary>
    Private mcmm_gap As Single = 0.0
    ''' <summary>剥離サイズ</summary>
    Private mcmm_peel As Single = 0.0
    ''' <summary>カット位置調整</summary>
    Private mcmm_cutadjust As Single = 0.0
    ''' <summary>カット枚数</summary>
    Private mcmm_cutcount As Integer = 1
    Private mcmm_cutfeed As Integer = 0
    ''' <summary>
    ''' Speed in mm/s, per PrtSpeed's description. The PrtSpeed setter keeps it a multiple of 10
    ''' from 70 to 150.
    ''' </summary>
    Private mcmm_printspeed As Integer = 120
    ''' <summary>印刷枚数</summary>
    Private mcmm_printcount As Integer = 0

    ''' <summary>印刷X位置のオフセット</summary>
    Private mcmm_xoffset As Single = 0.0
    ''' <summary>印刷Y位置のオフセット</summary>
    Private mcmm_yoffset As Single = 0.0

    ''' <summary>
    ''' Two entries: index 0 is the front (Direction1) and index 1 the back (Direction2).
    ''' </summary>
    Private mcmm_direction() As enPrinterDirection = New enPrinterDirection() {enPrinterDirection.Dir0, enPrinterDirection.Dir0}

    <TypeConverter(GetType(EnumDisplayNameConverter))> Public Enum enPrinterTagType As Integer
        <EnumDisplayName("標準")> Std = 0
        <EnumDisplayName("黒つや消し")> MatBlack = 1
    End Enum
    '    ''マット黒タグ
    Private mcmm_tagtype As enPrinterTagType = enPrinterTagType.Std
    ''マット黒タグ連続数
    Private mcmm_tageject As Integer = 0

    ''' <summary>
    ''' JP settings exposed as PrtStrobe and PrtLatch. Their setters store values with no range
    ''' check.
    ''' </summary>
    Private mcmm_strobe As Integer = 14
    Private mcmm_latch As Integer = 14

    Private mcmm_headtest As Integer = 0   'ヘッド毎印字テスト

    <TypeConverter(GetType(EnumDisplayNameConverter))> Public Enum enPrinterStopMode As Integer
        <EnumDisplayNameAttribute("第1ヘッド印字後")> Stop0
        <EnumDisplayNameAttribute("吐き出し後")> Stop1
    End Enum
    ''印字後停止モード
    Private mcmm_stopmode As enPrinterStopMode = enPrinterStopMode.Stop0

    ''' <summary>境界白紙</summary>
    Private mcmm_separateFF As Integer = 0

    Private mcmm_markprint As Boolean = False
    ''' <summary>
    ''' Three values, the mark's horizontal position, width and length, exposed as MarkPos,
    ''' MarkWidth and MarkHeight.
    ''' </summary>
    Private mcmm_markpos(2) As Single
    ''' <summary>
    ''' Head counts per side: index 0 is the front and index 1 the back. HeadCountFront and
    ''' HeadCountBack keep front plus back within the number of HeadInfo entries, but
    ''' cls_cmm_info_cache writes into the array directly.
    ''' </summary>
    Private mcmm_headcount() As Integer = New Integer() {2, 1}
    ''' <summary>
    ''' The constructor fills this with four heads. HeadInfo1..HeadInfo4 index into it without
    ''' checks.
    ''' </summary>
    Private mcmm_headinfo() As clsPrinterCmmHead = Nothing

    ''' <summary>
    ''' NonSerialized model definition for mcmm_printer_name. CmmPrinterName's setter rebuilds it,
    ''' and PrtDef creates it on first use.
    ''' </summary>
    <NonSerialized()> Private mcmm_prtdef As clsPrinterCmmDef = Nothing

    ''' <summary>
    ''' Drop-down of model names from clsPrinterCmm.CmmPrinterNames. It is non-exclusive, so other
    ''' text can be typed.
    ''' </summary>
    Private Class cls_cmm_printer_list_converter : Inherits StringConverter
        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Dim cpi_values() As String = clsPrinterCmm.CmmPrinterNames().ToArray
            Dim values As New System.ComponentModel.TypeConverter.StandardValuesCollection(cpi_values)
            Return values
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class

    <Description("CMMプリンターにコマンドを直接出力して印刷します"), b("有効", "無効"), TypeConverter(GetType(clsBooleanTextConverter)), Luna.PropertyDisplayName("直接出力"), Category("プリンター (CMM)")> _
    Public Property CmmDirect() As Boolean
        Get
            CmmDirect = mcmm_direct
        End Get
        Set(value As Boolean)
            mcmm_direct = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the drop-down in a fixed order: parallel ports first, then USB devices (added only
    ''' when UsbDeviceList reports more than zero), then the installed Windows printer names. It is
    ''' non-exclusive, so any device name can be typed.
    ''' </summary>
    Private Class cls_output_device_list_converter : Inherits StringConverter
        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Dim port_list As New List(Of String)
            port_list.AddRange(clsPrinterCmmDef.GetParallelPortList(False))

            Dim cmm_value() As String
            Dim usb_list_string As New List(Of String)
            If clsPrinterCmmDevice.UsbDeviceList(usb_list_string) > 0 Then
                port_list.AddRange(usb_list_string)
            End If

            cmm_value = clsPrinter.GetPrinterNames()
            If cmm_value.Length > 0 Then
                port_list.AddRange(cmm_value)
            End If

            Dim values As New System.ComponentModel.TypeConverter.StandardValuesCollection(port_list)
            Return values
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>プリンターの種別</summary>
    <TypeConverter(GetType(cls_cmm_printer_list_converter)), Luna.PropertyDisplayName("機種名"), Description("直接出力時のプリンターの機種を指定します"), Category("プリンター (CMM)")> _
    Public Property CmmPrinterName() As String
        Get
            CmmPrinterName = mcmm_printer_name
        End Get
        Set(ByVal value As String)
            mcmm_printer_name = value
            ' The model definition is rebuilt before update_cmm_printer_direct runs, so both
            ' follow the new name. PrtDef only creates a definition while the field is Nothing, so
            ' without this line it would keep returning the old model's definition.
            mcmm_prtdef = New clsPrinterCmmDef(mcmm_printer_name)
            update_cmm_printer_direct()
        End Set
    End Property

    ''' <summary>直接印刷記録デバイス名</summary>
    <TypeConverter(GetType(cls_output_device_list_converter)), Luna.PropertyDisplayName("出力先"), Description("出力先デバイス名を指定します"), Category("プリンター (CMM)")> _
    Public Property CmmDeviceName() As String
        Get
            CmmDeviceName = mcmm_device_name
        End Get
        Set(ByVal value As String)
            mcmm_device_name = value
        End Set
    End Property

    ''' <summary>印字可能サイズ</summary>
    <Luna.PropertyDisplayName("印字可能領域"), Description("印字可能用紙サイズの幅と長さの範囲(mm)"), Category("プリンター (CMM)"), [ReadOnly](True), System.Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property CmmPrinterPaperArea() As String
        Get
            CmmPrinterPaperArea = ""
            ' Empty when the model definition is invalid; otherwise the area is shown as
            ' "Left～Width , Top～Height". For example, Left 20, Width 110, Top 30 and Height 300
            ' give "20～110 , 30～300". It is computed on every read and marked XmlIgnore.
            If PrtDef.PrtTypeId() <> clsPrinterCmmDef.enPrtDefTypeId.PRTDEF_ID_INVALID Then
                With PrtDef.PrtArea
                    CmmPrinterPaperArea = String.Format("{0}～{1} , {2}～{3}", .Left, .Width, .Top, .Height)
                End With
            End If
        End Get
    End Property

    ''' <summary>2値化閾値  mcmm_bwthresh < 0 の場合は環境設定値に従う </summary>
    <Luna.PropertyDisplayName("2値化閾値"), Description("2値化の閾値を0～1.0で指定します、負の場合は環境設定を使用"), Category("プリンター (CMM)")> _
    Public Property CmmBwThreshold() As Single
        Get
            CmmBwThreshold = mcmm_bwthresh
        End Get
        Set(ByVal value As Single)
            ' Values above 1 are ignored without error, so 1.5 keeps the old threshold. Any value
            ' at or below 1 is stored, including negatives, which the field's note says defer to
            ' the environment setting.
            If value <= 1 Then
                mcmm_bwthresh = value
            End If
        End Set
    End Property

    ''' <summary>印刷X位置のオフセット</summary>
    <Luna.PropertyDisplayName("Xオフセット"), Description("印刷X位置のオフセット(mm)"), Category("プリンター (CMM)")> _
    Public Property OffsetX() As Single
        Get
            ' Rounded to one decimal on read only. The setter keeps the exact value, and OffsetY
            ' works the same way.
            Return CSng(Math.Round(mcmm_xoffset, 1))
        End Get
        Set(ByVal value As Single)
            mcmm_xoffset = value
        End Set
    End Property

    ''' <summary>印刷Y位置のオフセット</summary>
    <Luna.PropertyDisplayName("Yオフセット"), Description("印刷Y位置のオフセット(mm)"), Category("プリンター (CMM)")> _
    Public Property OffsetY() As Single
        Get
            Return CSng(Math.Round(mcmm_yoffset, 1))
        End Get
        Set(ByVal value As Single)
            mcmm_yoffset = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden array form of the head counts. HeadCountFront and HeadCountBack are XmlIgnore views
    ''' of its first two entries. Assigning it replaces the array, so the new array needs at least
    ''' two entries.
    ''' </summary>
    <Browsable(False), Luna.PropertyDisplayName("表裏ヘッド数保存用"), Category("プリンター (CMM)")> _
    Public Property HeadCount() As Integer()
        Get
            HeadCount = mcmm_headcount
        End Get
        Set(ByVal value() As Integer)
            mcmm_headcount = value
        End Set
    End Property

    <Luna.PropertyDisplayName("表面ヘッド数"), Description("両面プリンターの表面のヘッド数(VP-4000シリーズ)"), Category("プリンター (CMM)"), System.Xml.Serialization.XmlIgnore()> _
    Public Property HeadCountFront() As Integer
        Get
            HeadCountFront = mcmm_headcount(0)
        End Get
        Set(ByVal value As Integer)
            ' Rejects a front count that would make front plus back exceed the number of heads.
            ' With four heads and a back count of 2, front 3 is ignored (5 > 4) and front 2 is
            ' kept. The check needs the head array to exist, and HeadCountBack applies the same
            ' rule from the other side.
            If (mcmm_headcount(1) + value) <= mcmm_headinfo.Length Then
                mcmm_headcount(0) = value
            End If
        End Set
    End Property

    <Luna.PropertyDisplayName("裏面ヘッド数"), Description("両面プリンターの裏面のヘッド数(VP-4000シリーズ)"), Category("プリンター (CMM)"), System.Xml.Serialization.XmlIgnore()> _
    Public Property HeadCountBack() As Integer
        Get
            HeadCountBack = mcmm_headcount(1)
        End Get
        Set(ByVal value As Integer)
            If (mcmm_headcount(0) + value) <= mcmm_headinfo.Length Then
                mcmm_headcount(1) = value
            End If
        End Set
    End Property

    Private Class cls_headinfo_converter : Inherits ArrayConverter
        Public Overloads Overrides Function ConvertTo(ByVal context As _
            ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, _
            ByVal value As Object, ByVal destinationType As Type) As Object

            ' Only conversion to string is customised. A head array shows a fixed summary text,
            ' any other value, including Nothing, shows the not-set text, and other target types
            ' go to ArrayConverter.
            If destinationType Is GetType(String) Then
                If TypeOf value Is clsPrinterCmmHead() Then
                    Return clsMessage.Text("ヘッドごとの設定...")
                Else
                    Return clsMessage.Text("未設定")
                End If
            Else
                Return MyBase.ConvertTo(context, culture, value, destinationType)
            End If
        End Function
    End Class
    <TypeConverter(GetType(cls_headinfo_converter)), Luna.PropertyDisplayName("ヘッド設定"), Description("印字ヘッドごとの設定、シリアライズ用"), Category("プリンター (CMM)"), Browsable(False)> _
    Public Property HeadInfo() As clsPrinterCmmHead()
        Get
            HeadInfo = mcmm_headinfo
        End Get
        Set(value() As clsPrinterCmmHead)
            ' Renumbers HeadNo to each entry's position, so any array that is loaded or assigned
            ' is numbered from 0 upward. The HeadInfo1..HeadInfo4 setters do not renumber. Nothing
            ' is accepted and leaves the indexed properties without an array.
            mcmm_headinfo = value
            If mcmm_headinfo IsNot Nothing Then
                For i As Integer = 0 To mcmm_headinfo.Length - 1
                    mcmm_headinfo(i).HeadNo = i
                Next
            End If
        End Set
    End Property

    <Editor(GetType(clsPrinterCmmHead.clsHeadStyleEditor), GetType(UITypeEditor)), Luna.PropertyDisplayName("ヘッド１設定"), Description("印字ヘッドごとの設定"), Category("プリンター (CMM)"), System.Xml.Serialization.XmlIgnore()> _
    Public Property HeadInfo1() As clsPrinterCmmHead
        Get
            ' HeadInfo1 is index 0 and HeadInfo2..HeadInfo4 are indexes 1 to 3, so the array needs
            ' at least four entries.
            HeadInfo1 = mcmm_headinfo(0)
        End Get
        Set(value As clsPrinterCmmHead)
            mcmm_headinfo(0) = value
        End Set
    End Property

    <Editor(GetType(clsPrinterCmmHead.clsHeadStyleEditor), GetType(UITypeEditor)), Luna.PropertyDisplayName("ヘッド２設定"), Description("印字ヘッドごとの設定"), Category("プリンター (CMM)"), System.Xml.Serialization.XmlIgnore()> _
    Public Property HeadInfo2() As clsPrinterCmmHead
        Get
            HeadInfo2 = mcmm_headinfo(1)
        End Get
        Set(value As clsPrinterCmmHead)
            mcmm_headinfo(1) = value
        End Set
    End Property

    <Editor(GetType(clsPrinterCmmHead.clsHeadStyleEditor), GetType(UITypeEditor)), Luna.PropertyDisplayName("ヘッド３設定"), Description("印字ヘッドごとの設定"), Category("プリンター (CMM)"), System.Xml.Serialization.XmlIgnore()> _
    Public Property HeadInfo3() As clsPrinterCmmHead
        Get
            HeadInfo3 = mcmm_headinfo(2)
        End Get
        Set(value As clsPrinterCmmHead)
            mcmm_headinfo(2) = value
        End Set
    End Property

    <Editor(GetType(clsPrinterCmmHead.clsHeadStyleEditor), GetType(UITypeEditor)), Luna.PropertyDisplayName("ヘッド４設定"), Description("印字ヘッドごとの設定"), Category("プリンター (CMM)"), System.Xml.Serialization.XmlIgnore()> _
    Public Property HeadInfo4() As clsPrinterCmmHead
        Get
            HeadInfo4 = mcmm_headinfo(3)
        End Get
        Set(value As clsPrinterCmmHead)
            mcmm_headinfo(3) = value
        End Set
    End Property

#Region "CMM 設定1 VP系"
    '' VP/BV 系


    ''' <summary>ギャップ</summary>
    <Luna.PropertyDisplayName("ギャップ(mm)"), Description("ラベル間隔(mm)"), Category("プリンター (CMM設定1 VP系)")> _
    Public Property Gap() As Single
        Get
            Return mcmm_gap
        End Get
        Set(ByVal value As Single)
            mcmm_gap = value
        End Set
    End Property

    ''' <summary>剥離サイズ</summary>
    <Luna.PropertyDisplayName("剥離(mm)"), Description("剥離サイズ(mm)"), Category("プリンター (CMM設定1 VP系)")> _
    Public Property Peel() As Single
        Get
            Return mcmm_peel
        End Get
        Set(ByVal value As Single)
            mcmm_peel = value
        End Set
    End Property

    ''' <summary>カット幅調整 "-2.0 ～ +2.0	[単位：mm]"</summary>
    <Luna.PropertyDisplayName("カットアジャスト(mm)"), Description("カット位置調整(mm)"), Category("プリンター (CMM設定1 VP系)")> _
    Public Property CutAdjust() As Single
        Get
            ' Stored as given. The -2.0..+2.0 range in the summary, like CutCount's 1..99, is not
            ' checked here.
            Return mcmm_cutadjust
        End Get
        Set(ByVal value As Single)
            mcmm_cutadjust = value
        End Set
    End Property

    ''' <summary>カット枚数		1 ～ 99</summary>
    <Luna.PropertyDisplayName("カット枚数"), Description("カット枚数"), Category("プリンター (CMM設定1 VP系)")> _
    Public Property CutCount() As Integer
        Get
            Return mcmm_cutcount
        End Get
        Set(ByVal value As Integer)
            mcmm_cutcount = value
        End Set
    End Property

    ''' <summary>印字速度		70 ～ 150</summary>
    <Luna.PropertyDisplayName("印字速度"), Description("印字速度(mm/s) 70～150"), Category("プリンター (CMM設定1 VP系)")> _
    Public Property PrtSpeed() As Integer
        Get
            Return mcmm_printspeed
        End Get
        Set(ByVal value As Integer)
            ' Values outside 70..150 are ignored and the old speed is kept. Values inside are
            ' rounded to the nearest multiple of 10, with halves going up, by integer division: 84
            ' gives 80, 85 gives 90 and 150 stays 150.
            If value >= 70 AndAlso value <= 150 Then
                mcmm_printspeed = ((value + 5) \ 10) * 10
            End If
        End Set
    End Property

    ''' <summary>印字後停止</summary>
    <Luna.PropertyDisplayName("STOPモード"), Description("印字後停止モード"), Category("プリンター (CMM設定1 VP系)")> _
    Public Property StopMode() As enPrinterStopMode
        Get
            Return mcmm_stopmode
        End Get
        Set(ByVal value As enPrinterStopMode)
            mcmm_stopmode = value
        End Set
    End Property

    <Luna.PropertyDisplayName("境界白紙"), Description("境界白紙"), Category("プリンター (CMM設定1 VP系)")> _
    Public Property SepareteWhite As Integer
        Get
            Return mcmm_separateFF
        End Get
        Set(ByVal value As Integer)
            mcmm_separateFF = value
        End Set
    End Property

    <Luna.PropertyDisplayName("マーク印字"), Description("マーク印刷位置"), Category("プリンター (CMM設定1 VP系)"), b("する", "しない"), TypeConverter(GetType(clsBooleanTextConverter))> _
    Public Property MarkPrint As Boolean
        Get
            Return mcmm_markprint
        End Get
        Set(ByVal value As Boolean)
            mcmm_markprint = value
        End Set
    End Property

    <Luna.PropertyDisplayName("マーク横位置"), Description("マーク印刷横位置(mm)"), Category("プリンター (CMM設定1 VP系)")> _
    Public Property MarkPos As Single
        Get
            Return mcmm_markpos(0)
        End Get
        Set(ByVal value As Single)
            mcmm_markpos(0) = value
        End Set
    End Property

    <Luna.PropertyDisplayName("マーク幅"), Description("マーク印刷幅(mm)"), Category("プリンター (CMM設定1 VP系)")> _
    Public Property MarkWidth As Single
        Get
            Return mcmm_markpos(1)
        End Get
        Set(ByVal value As Single)
            mcmm_markpos(1) = value
        End Set
    End Property

    <Luna.PropertyDisplayName("マーク長さ"), Description("マーク印刷長さ(mm)"), Category("プリンター (CMM設定1 VP系)")> _
    Public Property MarkHeight As Single
        Get
            Return mcmm_markpos(2)
        End Get
        Set(ByVal value As Single)
            mcmm_markpos(2) = value
        End Set
    End Property

    <Luna.PropertyDisplayName("表方向"), Description("ラベル表面の方向(0,1,2,3)"), Category("プリンター (CMM設定1 VP系)")> _
    Public Property Direction1 As enPrinterDirection
        Get
            Return mcmm_direction(0)
        End Get
        Set(value As enPrinterDirection)
            ' Out-of-range integers cast to the enum, such as 4 or -1, are ignored. Direction2
            ' applies the same check.
            If (value >= enPrinterDirection.Dir0) AndAlso (value <= enPrinterDirection.Dir3) Then
                mcmm_direction(0) = value
            End If
        End Set
    End Property

    <Luna.PropertyDisplayName("裏方向"), Description("ラベル裏面の方向(0,1,2,3)"), Category("プリンター (CMM設定1 VP系)")> _
    Public Property Direction2 As enPrinterDirection
        Get
            Return mcmm_direction(1)
        End Get
        Set(value As enPrinterDirection)
            If (value >= enPrinterDirection.Dir0) AndAlso (value <= enPrinterDirection.Dir3) Then
                mcmm_direction(1) = value
            End If
        End Set
    End Property

    <Luna.PropertyDisplayName("テストカウント"), Category("プリンター (CMM設定1 VP系)")> _
    Public Property HeadTestCount() As Integer
        Get
            Return mcmm_headtest
        End Get
        Set(ByVal value As Integer)
            mcmm_headtest = value
        End Set
    End Property

#End Region

#Region "CMM 設定2 JP 系"
    <Luna.PropertyDisplayName("ストローブ"), Category("プリンター (CMM設定2 JP系)")> _
    Public Property PrtStrobe() As Integer
        Get
            Return mcmm_strobe
        End Get
        Set(ByVal value As Integer)
            mcmm_strobe = value
        End Set
    End Property

    <Luna.PropertyDisplayName("ラッチ"), Category("プリンター (CMM設定2 JP系)")> _
    Public Property PrtLatch() As Integer
        Get
            Return mcmm_latch
        End Get
        Set(ByVal value As Integer)
            mcmm_latch = value
        End Set
    End Property

    <Luna.PropertyDisplayName("タグ種別"), Category("プリンター (CMM設定2 JP系)")> _
    Public Property TagType() As enPrinterTagType
        Get
            Return mcmm_tagtype
        End Get
        Set(ByVal value As enPrinterTagType)
            mcmm_tagtype = value
        End Set
    End Property

    <Luna.PropertyDisplayName("タグ排出"), Category("プリンター (CMM設定2 JP系)")> _
    Public Property TagEject() As Integer
        Get
            Return mcmm_tageject
        End Get
        Set(ByVal value As Integer)
            mcmm_tageject = value
        End Set
    End Property
#End Region

#Region "CMM 設定3 BLP 系"
    ''' <summary>
    ''' Auto-implemented BLP settings. Their backing fields are serialized like the other fields,
    ''' and the constructor sets them all to 0. The ranges named in the descriptions are not
    ''' checked.
    ''' </summary>
    <Luna.PropertyDisplayName("ギャップ(mm)"), Description("ラベル間隔(mm)"), Category("プリンター (CMM設定3 BLP系)")> _
    Public Property GapBLP() As Single
    <Luna.PropertyDisplayName("ラベルアジャスト(mm)"), Description("印字開始位置補正(mm)"), Category("プリンター (CMM設定3 BLP系)")> _
    Public Property LabelAdjustBLP() As Single
    <Luna.PropertyDisplayName("カットアジャスト(mm)"), Description("カット位置補正(mm)"), Category("プリンター (CMM設定3 BLP系)")> _
    Public Property CutAdjustBLP() As Single
    <Luna.PropertyDisplayName("カット枚数"), Description("カット時のシート内ラベル枚数"), Category("プリンター (CMM設定3 BLP系)")> _
    Public Property CutCountBLP() As Integer
    <Luna.PropertyDisplayName("カット補正"), Description("ヘッド・カッター間の枚数"), Category("プリンター (CMM設定3 BLP系)")> _
    Public Property CutFeedBLP() As Integer
    <Luna.PropertyDisplayName("印字速度"), Description("印字速度 0～9"), Category("プリンター (CMM設定3 BLP系)")> _
    Public Property PrtSpeedBLP() As Integer
    <Luna.PropertyDisplayName("ストローブ"), Description("ストローブレベル 0～9"), Category("プリンター (CMM設定3 BLP系)")> _
    Public Property PrtStrobeBLP() As Integer
    <Luna.PropertyDisplayName("ヘッド電圧"), Description("ヘッド電圧レベル 0～9"), Category("プリンター (CMM設定3 BLP系)")> _
    Public Property PrtLevelBLP() As Integer

#End Region

#End Region

#Region "プリンター設定"
    ''' <summary>プリンター設定</summary>
    Public Function PrtDef() As clsPrinterCmmDef
        ' Created on first use from the current model name. This also covers copies made by
        ' Duplicate, where the NonSerialized field starts as Nothing.
        If mcmm_prtdef Is Nothing Then
            mcmm_prtdef = New clsPrinterCmmDef(mcmm_printer_name)
        End If
        Return mcmm_prtdef
    End Function

    Private Sub update_cmm_printer()
        ' Only VP printers get defaults here, and only while no DEVMODE is stored. Head enables
        ' read from the driver by the property editor are therefore not overwritten by later
        ' PrinterProperty assignments. JP printers pass update_printer's IsCmm check but nothing
        ' changes for them here.
        If IsCmmVP() AndAlso mdevmode_raw Is Nothing Then
            cls_cmm_info_cache.GetHeadDefault(mprinter_name, mpaper_name, Me)
        End If
    End Sub

    ''' <summary>
    ''' Delegates to clsPrinterCmmDef with the direct-output model name, not the Windows printer
    ''' name.
    ''' </summary>
    Private Sub update_cmm_printer_direct()
        clsPrinterCmmDef.GetHeadDefault(mcmm_printer_name, Me)
    End Sub

#End Region

#Region "機種別設定情報"

    ''' <summary>
    ''' Sets head defaults from a table keyed by the exact Windows printer name, and declares a
    ''' per-printer settings record.
    ''' </summary>
    Private Class cls_cmm_info_cache
        Public Shared Sub GetHeadDefault(ByVal printer_name As String, ByVal papaer_name As String, ByRef printer_info As clsPrinterInfo)
            With printer_info
                ' Select Case compares the whole name exactly and case-sensitively, unlike
                ' IsCmmVP's substring test. A queue named "CMM VP-3000 (Copy 1)" counts as VP for
                ' IsCmmVP but falls to Case Else here, which gives one front head and no back
                ' head.
                Select Case printer_name
                    Case "CMM VP-4000"
                        .HeadCount(0) = 2
                        .HeadCount(1) = 2
                    Case "CMM VP-3000"
                        .HeadCount(0) = 2
                        .HeadCount(1) = 1
                    Case "CMM VP-2000W"
                        .HeadCount(0) = 1
                        .HeadCount(1) = 1
                    Case "CMM VP-2000"
                        .HeadCount(0) = 2
                        .HeadCount(1) = 0
                    Case Else
                        .HeadCount(0) = 1
                        .HeadCount(1) = 0
                End Select

                ' Head 1 is not changed here. Head 2 is enabled only when there is a second front
                ' head, and heads 3 and 4 follow the back count. For "CMM VP-3000" (2 front, 1
                ' back), heads 2 and 3 are enabled and head 4 is disabled. The counts go straight
                ' into the array, bypassing HeadCountFront's sum check.
                .HeadInfo2.HeadEnable = (.HeadCount(0) > 1)
                .HeadInfo3.HeadEnable = (.HeadCount(1) > 0)
                .HeadInfo4.HeadEnable = (.HeadCount(1) > 1)
            End With
        End Sub


        ''' <summary>
        ''' Record for one printer name and paper name, holding four head settings coloured black,
        ''' red, black and red, the same order the outer class's constructor uses.
        ''' </summary>
        Public Class cls_cmm_setting
            Sub New(ByVal printer_name As String, ByVal papaer_name As String)
                mprinter_name = printer_name
                mpaper_name = papaer_name
                mhead_setting = New List(Of clsPrinterCmmHead)
                mhead_setting.Add(New clsPrinterCmmHead(Color.Black))
                mhead_setting.Add(New clsPrinterCmmHead(Color.Red))
                mhead_setting.Add(New clsPrinterCmmHead(Color.Black))
                mhead_setting.Add(New clsPrinterCmmHead(Color.Red))
            End Sub

            Private mprinter_name As String = ""
            Private mpaper_name As String = ""

            Public Property PrinterName As String
                Get
                    Return mprinter_name
                End Get
                Set(value As String)
                    mprinter_name = value
                End Set
            End Property
            Public Property PaperName As String
                Get
                    Return mpaper_name
                End Get
                Set(value As String)
                    mpaper_name = value
                End Set
            End Property
            ''' <summary>
            ''' Default indexer over the four heads. An index outside 0..3 throws from the List.
            ''' </summary>
            Default Public Property Head(ByVal index As Integer) As clsPrinterCmmHead
                Get
                    Return mhead_setting(index)
                End Get
                Set(value As clsPrinterCmmHead)
                    mhead_setting(index) = value
                End Set
            End Property
            Private mhead_setting As List(Of clsPrinterCmmHead)
        End Class

        Private Shared mlist_settings As New List(Of cls_cmm_setting)
    End Class

#End Region
End Class

End Namespace
