' Holds one layout field's settings for the property grid, its colour mapping for printer heads,
' value copying, hit testing and image drawing. Geometry is kept twice: in millimetres, which is
' persisted, and in screen pixels, which is not. mdraw_scale converts between the two, and
' mdraw_layout and mparent_label supply the face index, DPI, printer heads and faces. Colours and
' the image are persisted as colour names and encoded bytes. After binary or XML loading,
' Postprocessing has to rebuild the live image and grid buffers, and Duplicate calls it on each
' copy.
Option Explicit On

Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports System.Xml.Serialization

Imports C1.C1FlexGrid

Imports BarcodeLib

Namespace Luna
Partial Public Class clsLayoutField
    Implements IDisposable

    '縁取り
    <PropertyDisplayNameAttribute("縁取り色"), Xml.Serialization.XmlIgnore(), _
     DescriptionAttribute("フィールドの縁取り色を指定"), Browsable(False), CategoryAttribute("C.表示")> _
    Public Property FieldOutlineColor() As Color
        Get
            Return _FieldOutlineColor
        End Get
        Set(ByVal value As Color)
            _FieldOutlineColor = value
        End Set
    End Property
    ''' <summary>
    ''' Width in millimetres. OutlineBold uses it only when the face has no outline mode or when the
    ''' face cannot be found.
    ''' </summary>
    <DescriptionAttribute("フィールドの縁取り幅を指定(mm)"), PropertyDisplayNameAttribute("縁取り幅(mm)"), _
     Browsable(False), Xml.Serialization.XmlIgnore(), CategoryAttribute("C.表示")> _
    Public Property FieldOutlineBold() As Single
        Get
            Return _FieldOutlineBold
        End Get
        Set(ByVal value As Single)
            _FieldOutlineBold = value
        End Set
    End Property
    ''' <summary>
    ''' When true, OutlineBold returns 0, so a field used as the outline itself is never outlined
    ''' again.
    ''' </summary>
    <PropertyDisplayNameAttribute("縁取りに使用"), CategoryAttribute("C.表示"), _
     TypeConverter(GetType(clsBooleanTextConverter)), BooleanTextAttribute(New String() {"する", "しない"}), _
     DescriptionAttribute("フィールドを縁取り用に使用する")> _
    Public Property FieldOutlineUse() As Boolean
        Get
            Return _FieldOutlineUse
        End Get
        Set(ByVal value As Boolean)
            _FieldOutlineUse = value
        End Set
    End Property

    '入力・印刷
    <TypeConverter(GetType(clsBooleanTextConverter)), BooleanTextAttribute(New String() {"許可", "禁止"}), _
     CategoryAttribute("D.印刷"), PropertyDisplayNameAttribute("入力"), DescriptionAttribute("印刷時入力の可否")> _
    Public Property Input() As Boolean
        Get
            Return minput
        End Get
        Set(ByVal value As Boolean)
            minput = value
        End Set
    End Property
    <PropertyDisplayNameAttribute("印刷"), DescriptionAttribute("印刷の有無"), CategoryAttribute("D.印刷"), _
     TypeConverter(GetType(clsBooleanTextConverter)), BooleanTextAttribute(New String() {"する", "しない"})> _
    Public Property Print() As Boolean
        Get
            Return mprint
        End Get
        Set(ByVal value As Boolean)
            mprint = value
        End Set
    End Property
    ''' <summary>
    ''' HeadDefault makes RawColor return colours unchanged. Any other value is a 1-based head
    ''' number that RawColor maps to an entry in the printer's head table.
    ''' </summary>
    <CategoryAttribute("D.印刷"), PropertyDisplayNameAttribute("ヘッド"), DescriptionAttribute("印刷ヘッドのインデックス")> _
    Public Property PrintHead() As clsPrinterInfo.enPrinterHead
        Get
            Return mhead_index
        End Get
        Set(ByVal value As clsPrinterInfo.enPrinterHead)
            mhead_index = value
        End Set
    End Property

    'ファイル
    <DescriptionAttribute("ファイル名"), _
     EditorAttribute(GetType(System.Windows.Forms.Design.FileNameEditor), GetType(UITypeEditor)), _
     PropertyDisplayNameAttribute("ファイル名"), CategoryAttribute("A.全般"), Browsable(False)> _
    Public Property FileName() As String
        Get
            Return mfile_name
        End Get
        Set(ByVal value As String)
            mfile_name = value
        End Set
    End Property

    <DescriptionAttribute("リンク"), Browsable(False), CategoryAttribute("A.全般"), Xml.Serialization.XmlIgnore()> _
    Public Property LinkUri() As Uri
        Get
            Return mlink_uri
        End Get
        Set(ByVal value As Uri)
            mlink_uri = value
        End Set
    End Property

    <Xml.Serialization.XmlIgnore(), Browsable(False), DescriptionAttribute("Tag(オブジェクト)"), CategoryAttribute("A.全般")> _
    Public Property Tag() As Object
        Get
            Return mtag_object
        End Get
        Set(ByVal value As Object)
            mtag_object = value
        End Set
    End Property

    <DescriptionAttribute("フィールドスクリプトの関数名"), PropertyDisplayNameAttribute("関数名"), CategoryAttribute("A.全般")> _
    Public Property ScriptFunction() As String
        Get
            Return mscript_function
        End Get
        Set(ByVal value As String)
            mscript_function = value
        End Set
    End Property

    <Browsable(False), DescriptionAttribute("ユニークID"), CategoryAttribute("内部")> _
    Public Property UID() As Long
        Get
            Return muid
        End Get
        Set(ByVal value As Long)
            muid = value
        End Set
    End Property
    ''' <summary>
    ''' Persists the fore colour as text through ColorFromNameEx. The getter returns Color.Name,
    ''' which is the hex ARGB text for a colour that has no known name. The three properties below
    ''' use the same round trip for their colours.
    ''' </summary>
    <DescriptionAttribute("フィールドの描画色(名前)"), Browsable(False), CategoryAttribute("内部")> _
    Public Property ForeColorName() As String
        Get
            Return mfore_color.Name
        End Get
        Set(ByVal value As String)
            mfore_color = ColorFromNameEx(value)
        End Set
    End Property
    <Browsable(False), CategoryAttribute("内部"), DescriptionAttribute("フィールドの副描画色(名前)")> _
    Public Property ForeColor2Name() As String
        Get
            Return mfore_color2.Name
        End Get
        Set(ByVal value As String)
            mfore_color2 = ColorFromNameEx(value)
        End Set
    End Property
    <DescriptionAttribute("フィールドの背景色(名前)"), Browsable(False), CategoryAttribute("内部")> _
    Public Property BackColorName() As String
        Get
            Return mback_color.Name
        End Get
        Set(ByVal value As String)
            mback_color = ColorFromNameEx(value)
        End Set
    End Property
    <CategoryAttribute("内部"), Browsable(False), DescriptionAttribute("フィールドの塗りつぶし色(名前)")> _
    Public Property FillColorName() As String
        Get
            Return mfill_color.Name
        End Get
        Set(ByVal value As String)
            mfill_color = ColorFromNameEx(value)
        End Set
    End Property

    '更新関連
    <Browsable(False), Xml.Serialization.XmlIgnore(), DescriptionAttribute("フィールドの更新状態"), CategoryAttribute("内部")> _
    Public Property UpdateFlag() As Boolean
        Get
            Return mupdate
        End Get
        Set(ByVal value As Boolean)
            mupdate = value
            ' Setting true also raises the redraw flag. Setting false leaves mupdate_draw as it
            ' is, so clearing the update state does not cancel a pending redraw.
            If mupdate = True Then
                mupdate_draw = True
            End If
        End Set
    End Property

    '実寸座標
    <CategoryAttribute("内部"), DescriptionAttribute("フィールドの外接矩形(mm)"), Browsable(False)> _
    Public Property AreaOutsideMM() As RectangleF
        Get
            Return marea_outside_mm
        End Get
        Set(ByVal value As RectangleF)
            marea_outside_mm = value
        End Set
    End Property
    '画面座標
    <Xml.Serialization.XmlIgnore(), CategoryAttribute("内部"), Browsable(False), DescriptionAttribute("フィールドの外接矩形")> _
    Public Property AreaOutside() As Rectangle
        Get
            Return marea_o
        End Get
        Set(ByVal value As Rectangle)
            marea_o = value
        End Set
    End Property
    <Browsable(False), Xml.Serialization.XmlIgnore(), DescriptionAttribute("フィールドの内接矩形"), CategoryAttribute("内部")> _
    Public Property AreaInside() As Rectangle
        Get
            Return marea_i
        End Get
        Set(ByVal value As Rectangle)
            marea_i = value
        End Set
    End Property
    <CategoryAttribute("内部"), DescriptionAttribute("フィールドがパターン範囲をはみだしている可能性"), _
     Xml.Serialization.XmlIgnore(), Browsable(False)> _
    Public Property AreaOver() As Boolean
        Get
            Return _AreaOver
        End Get
        Set(ByVal value As Boolean)
            _AreaOver = value
        End Set
    End Property

    <Xml.Serialization.XmlIgnore(), CategoryAttribute("内部"), DescriptionAttribute("参照しているフォントが見つからない"), Browsable(False)> _
    Public Property FontNotFound() As Boolean
        Get
            Return _FontNotFound
        End Get
        Set(ByVal value As Boolean)
            _FontNotFound = value
        End Set
    End Property

    ''' <summary>
    ''' When set, PtInField and RcInField test against this region and not only against AreaOutside.
    ''' </summary>
    <Browsable(False), DescriptionAttribute("フィールドの外接リージョン"), CategoryAttribute("内部"), Xml.Serialization.XmlIgnore()> _
    Public Property RegionOutside() As Region
        Get
            Return mregion_o
        End Get
        Set(ByVal value As Region)
            mregion_o = value
        End Set
    End Property

    ''' <summary>
    ''' Encoded image bytes. These are what gets persisted, and Postprocessing rebuilds mimage from
    ''' them.
    ''' </summary>
    <Browsable(False), CategoryAttribute("内部"), DescriptionAttribute("イメージ実体のバイトデータ")> _
    Public Property ImageMemory() As Byte()
        Get
            Return mimage_memory
        End Get
        Set(ByVal value As Byte())
            mimage_memory = value
        End Set
    End Property

    'イメージ本体生成用
    <DescriptionAttribute("描画用ビットマップ"), Xml.Serialization.XmlIgnore(), CategoryAttribute("内部"), Browsable(False)> _
    Public Property Bitmap() As Bitmap
        Get
            Return mbitmap_buffer
        End Get
        Set(ByVal value As Bitmap)
            mbitmap_buffer = value
        End Set
    End Property

    '-----------------------------------------------------
    '印刷ヘッド考慮反映色
    '-----------------------------------------------------
    Public Function RawForeColor() As Color
        Return RawColor(mfore_color)
    End Function
    ''' <summary>
    ''' Maps a colour to the configured head colour using the field's own PrintHead. On front faces
    ''' (even FaceIndex), head n up to HeadCountFront becomes table index n-1, and otherwise 0. On
    ''' back faces, head n up to HeadCountBack becomes HeadCountFront+n-1, a larger n becomes
    ''' HeadCountFront, and with no back heads the index is 0. Example: 2 front heads and 1 back
    ''' head, head 1 on face 1 gives 2+1-1 = 2, the first back entry. An index beyond HeadInfo, or
    ''' no HeadInfo at all, returns the input colour.
    ''' </summary>
    Public Function RawColor(ByVal col As Color) As System.Drawing.Color
        Dim rawcol As Color = col
        If mhead_index <> clsPrinterInfo.enPrinterHead.HeadDefault Then
            Dim headindex As Integer = 0
            With mparent_label.PrinterInfo
                If mdraw_layout.FaceIndex Mod 2 = 0 Then
                    '表のヘッドインデックス決定
                    If mhead_index <= .HeadCountFront Then
                        headindex = mhead_index - 1
                    End If
                Else
                    '裏のヘッドインデックス決定
                    If .HeadCountBack > 0 Then
                        If mhead_index <= .HeadCountBack Then
                            headindex = .HeadCountFront + mhead_index - 1
                        Else
                            headindex = .HeadCountFront
                        End If
                    End If
                End If
                If .HeadInfo IsNot Nothing Then
                    If headindex < .HeadInfo.Length Then
                        rawcol = .HeadInfo(headindex).HeadColor
                    End If
                End If
            End With
        End If
        Return rawcol
    End Function
    ''' <summary>
    ''' Same front/back index mapping as RawColor, but uses the head passed in instead of
    ''' mhead_index, so callers can map a colour for a head other than the field's own.
    ''' </summary>
    Public Function RawColor2(ByVal col As Color, ByVal hindex As clsPrinterInfo.enPrinterHead) As System.Drawing.Color
        Dim rawcol As Color = col
        If hindex <> clsPrinterInfo.enPrinterHead.HeadDefault Then
            Dim headindex As Integer = 0
            With mparent_label.PrinterInfo
                If mdraw_layout.FaceIndex Mod 2 = 0 Then
                    '表のヘッドインデックス決定
                    If hindex <= .HeadCountFront Then
                        headindex = hindex - 1
                    End If
                Else
                    '裏のヘッドインデックス決定
                    If .HeadCountBack > 0 Then
                        If hindex <= .HeadCountBack Then
                            headindex = .HeadCountFront + hindex - 1
                        Else
                            headindex = .HeadCountFront
                        End If
                    End If
                End If
                If .HeadInfo IsNot Nothing Then
                    If headindex < .HeadInfo.Length Then
                        rawcol = .HeadInfo(headindex).HeadColor
                    End If
                End If
            End With
        End If
        Return rawcol
    End Function

    <Xml.Serialization.XmlIgnore(), Browsable(False), CategoryAttribute("C.表示"), DescriptionAttribute("描画用背景色")> _
    Public ReadOnly Property RawBackColor() As Color
        Get
            ' A transparent back colour falls back to the draw background, so callers always get a
            ' concrete colour to paint with.
            If mback_color = Color.Transparent Then
                Return mdraw_backcolor
            End If
            Return mback_color
        End Get
    End Property

    <CategoryAttribute("内部使用"), Browsable(False), Xml.Serialization.XmlIgnore()> _
    Public Property ValueString() As String
        Get
            Dim ret_txt As String = ""
            ' Returns the value that matches the field type. Shape returns the display name of its
            ' shape type, and any other type returns an empty string.
            Select Case Me.Type
                Case enFieldType.Text
                    ret_txt = Me.Text
                Case enFieldType.Barcode
                    ret_txt = Me.BarcodeText
                Case enFieldType.Image
                    ret_txt = Me.ImageFileName
                Case enFieldType.Block
                    ret_txt = Me.BlockName
                Case enFieldType.GridImage
                    ret_txt = Me.GridKeyValue
                Case enFieldType.Shape
                    ret_txt = EnumDisplayNameAttribute.GetDisplayName(GetType(clsLayoutField.enFieldShapeType), mshape_type)
                Case enFieldType.Rfid
                    ret_txt = Me.RfidText
                Case enFieldType.SyntheticSymbol
                    ret_txt = Me.SyntheticSymbolText
            End Select
            Return ret_txt
        End Get
        Set(ByVal value As String)
            ' The setter writes every value property whatever the type. ImageFileName loads a file
            ' only when Type is Image, so other types just store the text.
            Me.Text = value
            Me.BarcodeText = value
            Me.ImageFileName = value
            Me.GridKeyValue = value
            Me.BlockName = value
            Me.RfidText = value
            Me.SyntheticSymbolText = value
        End Set
    End Property

    ''' <summary>
    ''' Only Block fields list anything: the names of the label directory's immediate
    ''' subdirectories, skipping system or hidden ones. Other types, or an empty directory path,
    ''' give an empty list.
    ''' </summary>
    Public Function FolderGroups() As List(Of String)
        Dim ret As New List(Of String)
        Dim ldr As String = ""
        Select Case mfield_type
            Case enFieldType.Block
                ldr = ParentLabel.LabelDirectory()
            Case Else
        End Select
        If ldr.Length > 0 Then
            Dim this_dir As New DirectoryInfo(ldr)
            For Each ddr As DirectoryInfo In this_dir.GetDirectories()
                If (ddr.Attributes And (FileAttributes.System Or FileAttributes.Hidden)) = 0 Then
                    ret.Add(ddr.Name)
                End If
            Next
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Copies txt into every field named in ValueCopyFieldName across all faces and layers. Only
    ''' fields whose current value differs are written, and each write sets UpdateFlag, which also
    ''' requests a redraw.
    ''' </summary>
    Public Sub TextUpdate(ByVal txt As String)
        If ParentLabel Is Nothing = False Then
            If ValueCopyFieldName.Length > 0 Then
                Dim fnames As New List(Of String)
                ' Line breaks are turned into tabs so both separators split the names. Example:
                ' "A\r\nB\tA" splits to A, B, A. Duplicates and blanks are dropped after trimming,
                ' and the field's own name is skipped so it never copies into itself.
                For Each fld_name As String In ValueCopyFieldName.Replace(vbCrLf, vbTab).Split(vbTab)
                    Dim work_name As String = fld_name.Trim
                    If work_name.Length > 0 AndAlso fnames.Contains(work_name) = False Then
                        If work_name <> Me.Name Then
                            fnames.Add(fld_name)
                        End If
                    End If
                Next
                If fnames.Count > 0 Then
                    Dim fields As List(Of clsLayoutField) = SearchFields(fnames.ToArray)
                    For Each this_field As clsLayoutField In fields
                        ' Comparing first avoids flagging fields that already hold the value, so
                        ' they are not redrawn.
                        If this_field.ValueString <> txt Then
                            this_field.ValueString = txt
                            this_field.UpdateFlag = True
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects matches from every layer of every face of the parent label, including this field's
    ''' own layer. A name may therefore match fields on several faces.
    ''' </summary>
    Public Function SearchFields(ByVal fnames() As String) As List(Of clsLayoutField)
        Dim ret As New List(Of clsLayoutField)
        For Each this_face As clsLabel.clsLabelFace In ParentLabel.LabelFaces
            For Each this_layout As clsLayout In this_face.Layers
                ret.AddRange(this_layout.SearchFields(fnames, False))
            Next
        Next
        Return ret
    End Function

#Region "PIXELスケール"
    ''' <summary>
    ''' Multiplies by the current draw scale. Example: a scale X of 10 turns 2.5 into 25 pixels. The
    ''' Double overloads only narrow the result to Single.
    ''' </summary>
    Public Function ScaleXtoPixel(ByVal sx As Single) As Single
        Return sx * mdraw_scale.X
    End Function
    Public Function ScaleXtoPixel(ByVal sx As Double) As Single
        Return CType(sx * mdraw_scale.X, Single)
    End Function
    Public Function ScaleYtoPixel(ByVal sy As Single) As Single
        Return sy * mdraw_scale.Y
    End Function
    Public Function ScaleYtoPixel(ByVal sy As Double) As Single
        Return CType(sy * mdraw_scale.Y, Single)
    End Function
    Public Function ScaleSizetoPixel(ByVal siz As SizeF) As SizeF
        Dim new_size As New SizeF(siz.Width * mdraw_scale.X, siz.Height * mdraw_scale.Y)
        Return new_size
    End Function
    '----------------------------
    Public Function ScaleXfromPixel(ByVal px As Single) As Single
        ' Inverse of ScaleXtoPixel. With a zero scale, Single division yields infinity or NaN
        ' rather than throwing.
        Return px / mdraw_scale.X
    End Function
    Public Function ScaleYfromPixel(ByVal py As Single) As Single
        Return py / mdraw_scale.Y
    End Function
#End Region


    Public Function Dpi() As SizeF
        ' The DPI comes from the layout the field is currently drawn on, not from the field.
        Return mdraw_layout.Dpi
    End Function


    '深いコピー
    Public Function Duplicate() As clsLayoutField
        ' Deep copy through BinaryFormatter, so every non-NonSerialized member must be
        ' serializable. The placeholder instance is replaced by the deserialized one.
        Dim copy_field As New clsLayoutField
        Using mstream As New MemoryStream()
            Dim bformat As New BinaryFormatter
            bformat.Serialize(mstream, Me)
            mstream.Seek(0, SeekOrigin.Begin)
            copy_field = CType(bformat.Deserialize(mstream), clsLayoutField)
            ' The copy is re-attached to this field's parent label, then Postprocessing rebuilds
            ' its live image and grid buffers from the copied bytes.
            copy_field.ParentLabel = Me.mparent_label
            copy_field.Postprocessing()
        End Using
        Return copy_field
    End Function

    Public Sub Preprocessing()

    End Sub

    ''' <summary>
    ''' Must run after any deserialization. It recreates mimage from the persisted bytes, resets the
    ''' two grid bitmap slots to empty, and refreshes the master table when table use is on.
    ''' </summary>
    Public Sub Postprocessing()
        mimage = ImageFromByte(mimage_memory)
        mgrid_bitmap = New Bitmap() {Nothing, Nothing}
        If mtable_use = True Then
            master_table_update()
        End If
    End Sub

    Public Function ImageLoad(ByVal fn As String) As Image
        ' The stored bytes are reset before the buffer is handed to ImageFromFile. The image that
        ' call returns becomes the field's image.
        mimage_memory = Nothing
        mimage = ImageFromFile(fn, mimage_memory)
        Return mimage
    End Function

    ''' <summary>
    ''' Re-encodes img into mimage_memory and builds mimage from those bytes. Returns False with
    ''' both cleared when encoding fails or img is Nothing; the NullReferenceException from Save
    ''' falls into the general catch.
    ''' </summary>
    Public Function ImageFromImage(ByVal img As Image) As Boolean
        Dim ret As Boolean = False
        mimage = Nothing
        mimage_memory = Nothing
        Dim tm As New IO.MemoryStream
        Try
            img.Save(tm, img.RawFormat)
        Catch ex As ArgumentNullException
            ' If saving in the image's raw format raises ArgumentNullException, the image is
            ' encoded as PNG instead.
            img.Save(tm, System.Drawing.Imaging.ImageFormat.Png)
        Catch ex As Exception

        End Try
        tm.Seek(0, System.IO.SeekOrigin.Begin)
        If tm.Length > 0 Then
            '実体をバッファにロード
            Try
                ' VB arrays are sized by upper bound, so Length-1 gives exactly Length bytes.
                ReDim mimage_memory(CInt(tm.Length - 1))
                tm.Read(mimage_memory, 0, mimage_memory.Length)
                ' The stream given to Image.FromStream is not disposed here because GDI+ needs it
                ' open for the lifetime of the image.
                mimage = Image.FromStream(New IO.MemoryStream(mimage_memory))
                ret = True
            Catch ex As Exception

            End Try
        End If
        tm.Close()
        tm.Dispose()
        Return ret
    End Function

    '枠座標取得
    Public Function GetScaledBound() As Rectangle
        Dim rc As New Rectangle()
        rc.Location = mscaled_location
        rc.Size = mscaled_size
        Return rc
    End Function

    '指定座標はこのフィールド内か
    Public Function PtInField(ByVal g As Graphics, ByVal pt As Point) As Boolean
        Dim ret As Boolean = False
        Select Case mfield_type
            Case enFieldType.Shape
                Dim rct As Rectangle = marea_o
                rct.Inflate(5, 5)
                If rct.Contains(pt) = True Then
                    If mselect = True Then
                        ret = True
                    Else
                        Select Case Me.mshape_type
                            Case enFieldShapeType.Line
                                Dim dy As Double = marea_o.Bottom - marea_o.Top
                                Dim dx As Double = marea_o.Right - marea_o.Left
                                Dim pty As Double = pt.Y - marea_o.Top
                                Dim ptx As Double = pt.X - marea_o.Left
                                ' When the line box is under 30 pixels on either side, the whole
                                ' inflated box counts as a hit, since the slope test is unreliable
                                ' there.
                                If Math.Abs(dy) < 30 OrElse Math.Abs(dx) < 30 Then
                                    Return True
                                End If
                                Try
                                    ' Compares the slope of the box diagonal from its top-left
                                    ' corner with the slope to the point. Example: a 100x50 box
                                    ' gives 0.5, and point offset (40,22) gives 0.55, a difference
                                    ' of 0.05, so it hits. A zero ptx gives infinity in Double
                                    ' division rather than an exception.
                                    Dim k1 As Double = dy / dx
                                    Dim k2 As Double = pty / ptx
                                    If Math.Abs(k1 - k2) < 0.1 Then
                                        ret = True
                                    End If
                                Catch ex As Exception

                                End Try
                            Case Else
                                ' Outlined shapes are hit only near their border: inside the outer
                                ' box but outside the inner box shrunk by 5 pixels.
                                Dim rc_inner As Rectangle = marea_i
                                rc_inner.Inflate(-5, -5)
                                If rc_inner.Contains(pt) = False Then
                                    ret = True
                                End If
                        End Select
                    End If
                End If
            Case Else
                If marea_o.Contains(pt) = True Then
                    If mregion_o Is Nothing Then
                        ret = True
                    Else
                        ' GetHrgn allocates a native region handle, so ReleaseHrgn must follow the
                        ' test.
                        Dim rgn As IntPtr = mregion_o.GetHrgn(g)
                        If GDI.PtInRegion(rgn, pt.X, pt.Y) = True Then
                            ret = True
                        End If
                        mregion_o.ReleaseHrgn(rgn)
                    End If
                End If
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' True when the rectangle overlaps AreaOutside and, if a region is set, also overlaps that
    ''' region. The temporary region is disposed in Finally even if the intersection throws.
    ''' </summary>
    Public Function RcInField(ByVal g As Graphics, ByVal rct As Rectangle) As Boolean
        Dim ret As Boolean = False
        If Rectangle.Intersect(marea_o, rct).IsEmpty = False Then
            If mregion_o Is Nothing Then
                ret = True
            Else
                Dim workrc As New RectangleF(CType(rct.X, Single), CType(rct.Y, Single), _
                                            CType(rct.Width, Single), CType(rct.Height, Single))
                Dim workr As New Region(workrc)
                Try
                    workr.Intersect(mregion_o)
                    If workr.IsEmpty(g) = False Then
                        ret = True
                    End If
                Finally
                    If workr Is Nothing = False Then
                        workr.Dispose()
                        workr = Nothing
                    End If
                End Try
            End If
        End If
        Return ret
    End Function

    Public Function SelectionToggle() As Boolean
        ' Flips the selection flag and returns the new state. While selected, shapes are hit
        ' anywhere in their inflated box.
        mselect = Not mselect
        Return mselect
    End Function

    '自身の所属するフェース
    <Browsable(False)> Public ReadOnly Property MyFace() As clsLabel.clsLabelFace
        Get
            Dim f As clsLabel.clsLabelFace = Nothing
            ' Returns Nothing when FaceIndex is outside the parent's face count.
            If mdraw_layout.FaceIndex < mparent_label.LabelFaceCount Then
                f = mparent_label.LabelFaces(mdraw_layout.FaceIndex)
            End If
            Return f
        End Get
    End Property

    '縁取り幅取得
    <Browsable(False)> Public ReadOnly Property OutlineBold() As Single
        Get
            ' Checks are ordered. A field used as an outline gets 0. A missing face, or a face
            ' whose outline mode is No, gives the field's own width. Otherwise the face's width
            ' wins.
            If Me.FieldOutlineUse = True Then
                Return 0
            End If
            Dim f As clsLabel.clsLabelFace = Me.MyFace
            If f Is Nothing OrElse f.OutlineMode = clsLabel.clsLabelFace.enOutlineMode.No Then
                Return Me.FieldOutlineBold
            End If
            Return Me.MyFace.OutlineBold
        End Get
    End Property

    '縁取り色取得
    <Browsable(False)> Public ReadOnly Property OutlineColor() As Color
        Get
            With Me
                ' Unlike OutlineBold, this reads MyFace without first checking it for Nothing.
                If .MyFace.OutlineMode = clsLabel.clsLabelFace.enOutlineMode.No Then
                    Return .FieldOutlineColor
                End If
                Return .MyFace.OutlineColor
            End With
        End Get
    End Property

    '-----------------------------------------------------
    'IF and PROC for FieldType.Shape
    '-----------------------------------------------------
    '線幅
    <CategoryAttribute("種別 罫線"), DescriptionAttribute("線の太さ(mm)"), _
     PropertyDisplayNameAttribute("線幅(mm)"), FieldTypeAttribute(enFieldType.Shape)> _
    Public Property LineBold() As System.Single
        Get
            ' Width in millimetres.
            Return mline_bold
        End Get
        Set(ByVal value As Single)
            mline_bold = value
        End Set
    End Property

    '線種別
    <CategoryAttribute("種別 罫線"), DescriptionAttribute("図形フィールドの副種別"), _
     PropertyDisplayNameAttribute("副種別"), FieldTypeAttribute(enFieldType.Shape)> _
    Public Property ShapeType() As enFieldShapeType
        Get
            Return mshape_type
        End Get
        Set(ByVal value As enFieldShapeType)
            mshape_type = value
        End Set
    End Property
    '線スタイル
    <CategoryAttribute("種別 罫線"), DescriptionAttribute("線のスタイル"), _
     PropertyDisplayNameAttribute("線種"), FieldTypeAttribute(enFieldType.Shape)> _
    Public Property LineStyle() As Drawing2D.DashStyle
        Get
            Return mline_style
        End Get
        Set(ByVal value As Drawing2D.DashStyle)
            mline_style = value
        End Set
    End Property
    <CategoryAttribute("種別 罫線"), DescriptionAttribute("線のカスタムスタイル"), _
     PropertyDisplayNameAttribute("カスタム線種"), FieldTypeAttribute(enFieldType.Shape)> _
    Public Property LinePattern() As Integer()
        Get
            ' Integer array used for the custom dash pattern.
            Return mline_pattern
        End Get
        Set(ByVal value As Integer())
            mline_pattern = value
        End Set
    End Property
    <CategoryAttribute("種別 罫線"), DescriptionAttribute("線の始端のスタイル"), _
     DefaultValue(GetType(Drawing2D.LineCap), "Flat"), _
     PropertyDisplayNameAttribute("始端"), FieldTypeAttribute(enFieldType.Shape)> _
    Public Property LineStartCap() As Drawing2D.LineCap
        Get
            Return mline_startcap
        End Get
        Set(ByVal value As Drawing2D.LineCap)
            mline_startcap = value
        End Set
    End Property
    <CategoryAttribute("種別 罫線"), DescriptionAttribute("線の終端のスタイル"), _
     DefaultValue(GetType(Drawing2D.LineCap), "Flat"), _
     PropertyDisplayNameAttribute("終端"), FieldTypeAttribute(enFieldType.Shape)> _
    Public Property LineEndCap() As Drawing2D.LineCap
        Get
            Return mline_endcap
        End Get
        Set(ByVal value As Drawing2D.LineCap)
            mline_endcap = value
        End Set
    End Property
    <CategoryAttribute("種別 罫線"), DescriptionAttribute("線の終端のスタイル"), _
     DefaultValue(GetType(Drawing2D.LineJoin), "Miter"), _
     PropertyDisplayNameAttribute("角の形状"), FieldTypeAttribute(enFieldType.Shape)> _
    Public Property LineJoin() As Drawing2D.LineJoin
        Get
            Return mline_join
        End Get
        Set(ByVal value As Drawing2D.LineJoin)
            mline_join = value
        End Set
    End Property

    '-----------------------------------------------------
    'IF and PROC for FieldType.Image
    '-----------------------------------------------------
    '画像
    <CategoryAttribute("種別 画像"), DescriptionAttribute("画像オブジェクト"), PropertyDisplayNameAttribute("画像"), FieldTypeAttribute(enFieldType.Image)> _
    <Xml.Serialization.XmlIgnore()> Public Property Image() As Image
        Get
            Return mimage
        End Get
        Set(ByVal value As Image)
            ' Assignment re-encodes through ImageFromImage, so the persisted bytes follow the new
            ' image. The success result is discarded.
            ImageFromImage(value)
        End Set
    End Property
    '画像ファイルのパス名
    <CategoryAttribute("種別 画像"), DescriptionAttribute("画像ファイル名"), PropertyFileExtentionAttribute(clsFileName.enFileType.Image), _
    PropertyDisplayNameAttribute("画像ファイル名"), EditorAttribute(GetType(clsFileNameEditorExt), GetType(UITypeEditor)), FieldTypeAttribute(enFieldType.Image), _
    Xml.Serialization.XmlIgnore()> Public Property ImageFileName() As String
        Get
            Return mimage_file
        End Get
        Set(ByVal value As String)
            ' Loads the file only for Image fields and non-empty names. This property is
            ' XmlIgnore, and ImageFileNameSave persists the same text without loading, so
            ' deserializing never reads image files.
            mimage_file = value
            If mimage_file.Length > 0 AndAlso Me.Type = enFieldType.Image Then
                ImageLoad(mimage_file)
            End If
        End Set
    End Property
    <CategoryAttribute("種別 画像"), DescriptionAttribute("画像ファイル名"), Browsable(False)> _
    Public Property ImageFileNameSave() As String
        Get
            Return mimage_file
        End Get
        Set(ByVal value As String)
            mimage_file = value
        End Set
    End Property

    '縁取り分解能
    <CategoryAttribute("種別 画像"), DescriptionAttribute("縁取り作成時のシフト増分"), PropertyDisplayNameAttribute("縁取り分解能"), FieldTypeAttribute(enFieldType.Image)> _
    Public Property OutlineImageStep() As Integer
        Get
            ' Passed to ImageShift as the shift increment used when building the outline.
            Return _OutlineImageStep
        End Get
        Set(ByVal value As Integer)
            _OutlineImageStep = value
        End Set
    End Property

    Private Function field_draw_image(ByVal g As Graphics) As Boolean
        ' Returns False with no image. Otherwise it draws either from the buffer, an outlined
        ' version, or the image with optional head colour remapping.
        If mimage Is Nothing = True Then Return False

        Dim ok As Boolean = True
        Dim pos As New PointF(0.0F, 0.0F)
        Dim fsize As SizeF = mfield_size
        '-----------------------------------------------------------
        'イメージは決まった色-幅で準備
        '-----------------------------------------------------------
        If mbitmap_buffer Is Nothing = False AndAlso (mdraw_flag And 1) = 0 Then
            '印刷以外はバッファリング
            draw_bitmap_buffer(g, mimage_size, pos, enDrawOrgin.orgLeftTop, False)
            Return True
        End If

        Dim use_image As Image = mimage
        '----------------------------------------------------------------------
        'マスターウィンドウでサイズチェンジに伴ない可変としたい
        'ので、
        '※このフィールドのサイズがバインドされている場合のスケールには
        '必ず+１を
        '----------------------------------------------------------------------
        If fsize.IsEmpty = True Then
            fsize = ImageSizeMM(mimage, 25.0F)
        Else
            If fsize.Width = 0 Then
                fsize.Width = CType(fsize.Height * (use_image.Width / use_image.Height), Single)
            ElseIf fsize.Height = 0 Then
                fsize.Height = CType(fsize.Width * (use_image.Height / use_image.Width), Single)
            End If
        End If
        use_image = Nothing
        ' The computed size is stored so buffered draws reuse it.
        mimage_size = fsize

        Dim attr As ImageAttributes = Nothing
        ' Outlines apply when the width is positive and the face mode is not Body. The image is
        ' made two-colour on the face back colour and shifted by the width. It is drawn grown by
        ' twice the width and offset by minus the width, with the back colour keyed transparent.
        ' Example: a 30x20 image with width 0.5 is drawn 31x21 at (-0.5,-0.5).
        If OutlineBold > 0 AndAlso MyFace.OutlineMode <> clsLabel.clsLabelFace.enOutlineMode.Body Then
            Dim olp As Integer = CType(ScaleXtoPixel(OutlineBold), Integer)
            Using img2 As Image = ImageToBw(mimage, OutlineColor, MyFace.BackColor, 1.0F)
                Using img As Image = ImageShift(img2, mimage_size, OutlineBold, OutlineImageStep, MyFace.BackColor)
                    Dim imgsize As New SizeF(mimage_size.Width + OutlineBold * 2.0F, _
                                                mimage_size.Height + OutlineBold * 2.0F)
                    Dim ppos As New PointF(-1 * OutlineBold, -1 * OutlineBold)
                    Using im_attr As New ImageAttributes
                        im_attr.SetColorKey(MyFace.BackColor, MyFace.BackColor)
                        ' Outline mode draws only the shifted silhouette. The other modes also
                        ' draw the original image on top at (OutlineBold, OutlineBold) inside the
                        ' enlarged area.
                        If MyFace.OutlineMode = clsLabel.clsLabelFace.enOutlineMode.Outline Then
                            draw_image(g, img, imgsize, ppos, enDrawOrgin.orgLeftTop, False, im_attr)
                        Else
                            Dim fpos2 As New PointF(OutlineBold, OutlineBold)
                            draw_image(g, img, imgsize, ppos, mimage, mimage_size, fpos2, enDrawOrgin.orgLeftTop, im_attr)
                        End If
                    End Using
                End Using
            End Using
            Return ok
        End If

        ' Only when head mapping changes the fore colour are pixels exactly equal to ForeColor
        ' remapped to the head colour. Otherwise attr stays Nothing and the image is drawn as is.
        If RawForeColor() <> ForeColor Then
            Dim map As New ColorMap
            With map
                .OldColor = Me.ForeColor
                .NewColor = RawForeColor()
            End With
            Dim cmap() As ColorMap = {map}
            attr = New ImageAttributes
            attr.SetRemapTable(cmap, ColorAdjustType.Bitmap)
        End If
        draw_image(g, mimage, mimage_size, pos, enDrawOrgin.orgLeftTop, False, attr)
        Return ok
    End Function

End Class
End Namespace
