' Holds page images for import in two disposable forms, each saved as XML and gzip-compressed when
' clsFileName.IsCompressType says the file name calls for it. clsGridImage keeps one source
' picture, takes off a margin, and cuts the rest into equal cells of Dot size; each cell comes
' back as a new bitmap by index, by row and column, or by label. clsGroupImage keeps a list of
' separate pictures, each identified by an upper-cased group and label pair. Both store the
' encoded image bytes next to the Image object: the bytes are what gets serialized, and Image is
' rebuilt from them. Load finds its file with clsFileName.SearchFile and swaps in the new state
' only after deserializing succeeds; Save and Load report failure through a False result.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization


Namespace Luna
''' <summary>
''' PDF取りこみ用イメージクラス
''' </summary>
''' <remarks></remarks>
<Serializable()> _
<System.ComponentModel.TypeConverter(GetType(PropertyDisplayConverter))> _
Public Class clsGridImage
  Implements IDisposable

  'class Variables
  Private mfile_name As String      '名称
  ''' <summary>
  ''' Set by the Label setter and cleared by Load; it is never serialized because EditFlag is
  ''' XmlIgnore.
  ''' </summary>
  Private medit_flag As Boolean     '編集フラグ
  'Original Image Datas
  Private mimage As Image                         'イメージ
  ''' <summary>
  ''' Path of the source bitmap, serialized through ImageFileName and copied over by Load.
  ''' </summary>
  Private mimage_file As String                   'イメージファイル
  ''' <summary>
  ''' Encoded image bytes; this is the serialized copy of the picture, and the ImageMemory setter
  ''' and the Image getter decode it into mimage.
  ''' </summary>
  Private mimage_memory As Byte()                 'イメージデータ
  ''' <summary>
  ''' Cell size in pixels; Count, init_label and Item(idx, size) divide by its width and height with
  ''' integer division, so a zero part raises DivideByZeroException.
  ''' </summary>
  Private mdot As Size                            '分割サイズ
  Private mdpi As Single                          '解像度
  ''' <summary>
  ''' Left and Top are offsets into the picture, while Width and Height act as the right and bottom
  ''' margins, not as a size.
  ''' </summary>
  Private mmargine As Rectangle                   '余白サイズ
  ''' <summary>
  ''' Trim applied inside every cell: Left and Top move the cell's start, and Left+Width and
  ''' Top+Height are taken off its width and height.
  ''' </summary>
  Private mclip As Rectangle                      '分割画像のスキップ
  ''' <summary>
  ''' One name per cell in row-major order, stored upper-cased by the Label setter.
  ''' </summary>
  Private mlabel As String()                      'ラベルコレクション
  ''' <summary>
  ''' Numeric format for default labels; no member here assigns it, so Integer.ToString(Nothing)
  ''' gives the general format ("0", "1", ...).
  ''' </summary>
  Private mfmt_text As String                     'フォーマット

  ''' <summary>
  ''' Names start as empty strings rather than Nothing; every other field keeps its default until it
  ''' is set or Load fills it.
  ''' </summary>
  Public Sub New()
    mfile_name = ""
    mimage_file = ""
  End Sub


  ''' <summary> イメージをリソース解放 </summary>
  Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
    ' The disposing argument is not checked, so both call paths release the same things.
    If Me.disposedValue Then Return
    ' The image and the byte buffer are released here, and repeated calls return early.
    If (Me.mimage IsNot Nothing) Then
      Me.mimage.Dispose()
      Me.mimage = Nothing
    End If
    If (Me.mimage_memory IsNot Nothing) Then
      Me.mimage_memory = New Byte(0) {}
      Me.mimage_memory = Nothing
    End If
    Me.disposedValue = True
  End Sub
  ''' <summary> リソース解放 </summary>
  Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
    ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
    Me.Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
  ''' <summary>
  ''' Guard read by Dispose(Boolean) so that the release work runs only once.
  ''' </summary>
  Private disposedValue As Boolean

  ''' <summary>
  ''' シリアライズ用のファイル名
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <XmlIgnore(), System.ComponentModel.Browsable(False)> _
  Public Property FileName() As String
    Get
      ' Holds the path last written by Save or found by Load.
      Return mfile_name
    End Get
    Set(ByVal Value As String)
      mfile_name = Value
    End Set
  End Property
  ''' <summary>
  ''' 編集フラグ
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <XmlIgnore(), System.ComponentModel.Browsable(False), _
  System.ComponentModel.Category("全般"), PropertyDisplayName("編集フラグ")> _
  Public Property EditFlag() As Boolean
    Get
      Return medit_flag
    End Get
    Set(ByVal Value As Boolean)
      medit_flag = Value
    End Set
  End Property
  ''' <summary>
  ''' オリジナルのイメージファイル名
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <System.ComponentModel.Category("全般"), System.ComponentModel.Description("オリジナルのビットマップファイル名"), PropertyDisplayName("ファイル名")> _
  Public Property ImageFileName() As String
    Get
      Return mimage_file
    End Get
    Set(ByVal Value As String)
      mimage_file = Value
    End Set
  End Property
  ''' <summary>
  ''' 分割のもとになるイメージ本体
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <XmlIgnore(), System.ComponentModel.Category("全般"), System.ComponentModel.Description("イメージ本体"), PropertyDisplayName("イメージ")> _
  Public Property Image() As Image
    Get
      ' Decodes the byte buffer on the first read when no image is held; the result is cached, so
      ' later reads return the same instance.
      If mimage Is Nothing AndAlso mimage_memory IsNot Nothing Then
        mimage = ImageFromByte(mimage_memory)
      End If
      Return mimage
    End Get
    Set(ByVal Value As Image)
      ' Assigning here leaves mimage_memory unchanged, and only those bytes are written by Save.
      mimage = Value
    End Set
  End Property
  '全体の幅
  Public Function ImageWidth() As Integer
    Dim mw As Integer = 0
    ' The visible width is the full width minus the left and right margins, plus one; for example,
    ' 1000 px with Left 10 and Width 20 gives 971. It reads the field directly, so it stays 0
    ' until an image has been set or decoded.
    If mimage IsNot Nothing Then mw = mimage.Width - (mmargine.Left + mmargine.Width) + 1
    Return mw
  End Function
  '全体の高さ
  Public Function ImageHeight() As Integer
    Dim mh As Integer = 0
    ' Same rule for height: 500 px with Top 5 and Height 15 gives 481.
    If mimage IsNot Nothing Then mh = mimage.Height - (mmargine.Top + mmargine.Height) + 1
    Return mh
  End Function
  ''' <summary>
  ''' イメージのバイトデータ
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <System.ComponentModel.Browsable(False), System.ComponentModel.Category("内部"), System.ComponentModel.Description("イメージ実体のバイトデータ(シリアライズ用)")> _
  Public Property ImageMemory() As Byte()
    Get
      Return mimage_memory
    End Get
    Set(ByVal Value As Byte())
      ' Decodes the bytes at once, so Image, ImageWidth and ImageHeight see the new picture
      ' straight away; XmlSerializer goes through this setter during Load.
      mimage_memory = Value
      mimage = ImageFromByte(mimage_memory)
    End Set
  End Property
  ''' <summary>
  ''' 分割単位
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <System.ComponentModel.Browsable(False), _
  System.ComponentModel.Category("全般"), System.ComponentModel.Description("分割単位"), PropertyDisplayName("縦横分割ドット数")> _
  Public Property Dot() As Size
    Get
      Return mdot
    End Get
    Set(ByVal Value As Size)
      mdot = Value
    End Set
  End Property
  ''' <summary>
  ''' 横の分割単位
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <XmlIgnore(), System.ComponentModel.Category("全般"), System.ComponentModel.Description("横分割単位"), PropertyDisplayName("横ドット数")> _
  Public Property DotX() As Integer
    Get
      ' DotX and DotY are XmlIgnore views onto mdot, so the cell size is serialized only once,
      ' through Dot.
      Return mdot.Width
    End Get
    Set(ByVal Value As Integer)
      mdot.Width = Value
    End Set
  End Property
  ''' <summary>
  ''' 縦の分割単位
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <XmlIgnore(), System.ComponentModel.Category("全般"), System.ComponentModel.Description("縦分割単位"), PropertyDisplayName("縦ドット数")> _
  Public Property DotY() As Integer
    Get
      Return mdot.Height
    End Get
    Set(ByVal Value As Integer)
      mdot.Height = Value
    End Set
  End Property
  ''' <summary>
  ''' Dpi
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <System.ComponentModel.Category("全般"), System.ComponentModel.Description("規定の解像度"), PropertyDisplayName("解像度(DPI)")> _
  Public Property Dpi() As Single
    Get
      Return mdpi
    End Get
    Set(ByVal Value As Single)
      mdpi = Value
    End Set
  End Property
  ''' <summary>
  ''' イメージの余白
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <System.ComponentModel.Category("全般"), PropertyDisplayName("全体の余白")> _
  Public Property Margine() As Rectangle
    Get
      Return mmargine
    End Get
    Set(ByVal Value As Rectangle)
      mmargine = Value
    End Set
  End Property
  ''' <summary>
  ''' クリッピング範囲
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <System.ComponentModel.Category("全般"), PropertyDisplayName("各画像のクリップ範囲")> _
  Public Property ClipRect() As Rectangle
    Get
      Return mclip
    End Get
    Set(ByVal Value As Rectangle)
      mclip = Value
    End Set
  End Property
  ''' <summary>
  ''' ラベルコレクション
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <System.ComponentModel.Category("全般"), System.ComponentModel.Description("各分割画像の名称"), PropertyDisplayName("ラベル")> _
  Public Property Labels() As String()
    Get
      Return mlabel
    End Get
    Set(ByVal Value As String())
      mlabel = Value
    End Set
  End Property
  ''' <summary>
  ''' ラベルインデックス
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <XmlIgnore()> _
  Default Public Property Label(ByVal idx As Integer) As String
    Get
      ' Defaults to the formatted index. With no labels yet, init_label builds a full set and the
      ' index must fall inside it; with labels present, an index past the end falls back to its
      ' number (12 labels, idx 15 gives "15").
      Dim s As String
      s = idx.ToString(mfmt_text)
      If mlabel Is Nothing Then
        init_label()
        s = mlabel(idx)
      Else
        If mlabel.GetLength(0) > idx Then s = mlabel(idx)
      End If
      Return s
    End Get
    Set(ByVal Value As String)
      ' Needs mlabel already built, idx within it and a non-Nothing value; the value is
      ' upper-cased to match Item(String), which upper-cases its search key.
      mlabel(idx) = Value.ToUpper
      medit_flag = True
    End Set
  End Property
  '画像の数
  Public Function Count() As Integer
    ' Counts only whole cells, as rows times columns: a 971×481 area with a 100×80 Dot gives 9
    ' columns × 6 rows = 54.
    Dim mc, mg As Integer
    Dim ct As Integer = 0
    If mimage IsNot Nothing Then
      mg = ImageHeight() \ mdot.Height
      mc = ImageWidth() \ mdot.Width
      ct = mg * mc
    End If
    Return ct
  End Function

  'indexは添え字
  Public Function Item(ByVal nm As String) As Image
    If mlabel IsNot Nothing Then
      ' Case-insensitive through upper-casing and returns the first match. It does not call
      ' init_label, so default labels can be found only after the Label getter has built them.
      Dim i As Integer = Array.IndexOf(mlabel, nm.ToUpper)
      If i >= 0 Then Return Item(i)
    End If
    Return Nothing
  End Function
  Public Function Item(ByVal idx As Integer) As Image
    ' Uses Dot as the output size, so a cell is copied without scaling except for the clip trim.
    Return Item(idx, mdot)
  End Function
  Public Function Item(ByVal r As Integer, ByVal c As Integer) As Image
    Return Item(r, c, mdot)
  End Function

  Public Function Item(ByVal idx As Integer, ByVal dsiz As Size) As Image
    Dim r, c As Integer
    ' Splits the flat index by the column count: with 9 columns, idx 13 gives row 1 and column 4.
    r = Math.DivRem(idx, ImageWidth() \ mdot.Width, c)
    Return Item(r, c, dsiz)
  End Function
  Public Function Item(ByVal r As Integer, ByVal c As Integer, ByVal dsiz As System.Drawing.Size) As Image
    '作成するイメージ
    Dim dst As New Bitmap(dsiz.Width, dsiz.Height)
    '描画先
    Dim dr As New Rectangle(New Point(0, 0), dsiz)
    '描画元
    Dim sr As New Rectangle(New Point(c * mdot.Width, r * mdot.Height), mdot)
    ' With Dot 100×80, margin Left 10 and Top 5, and clip (2,3,4,1), cell row 1 column 4 reads
    ' from X=400+10+2=412, Y=80+5+3=88, with size 94×76.
    sr.X += (mmargine.Left + mclip.Left)
    sr.Y += (mmargine.Top + mclip.Top)
    sr.Width -= (mclip.Left + mclip.Width)
    sr.Height -= (mclip.Top + mclip.Height)

    '描画オブジェクトの作成
    Dim g As Graphics = Graphics.FromImage(dst)
    ' Any drawing error is swallowed, and the caller still gets the blank bitmap of dsiz; the
    ' returned bitmap is new and belongs to the caller.
    Try
      '拡大縮小する場合
      If dr.Size <> sr.Size Then
        '描画品質を最高にする
        '　最近傍補間よりも、バイキュービック法、バイリニア法のほうが、
        '　画質がいいです。完成度は、バイキュービック法 ＞ バイリニア法 ＞
        '　最近傍補間です
        '　バイキュービック法とバイリニア法は補間処理を行って、比較的に
        '　滑らかになります。それに比べて最近傍補間法は補間処理を行わないた
        '　め、ジャギーが発生します
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        ' These quality settings apply only when the trimmed source and the target differ in size;
        ' equal sizes get a plain copy with default settings.
        g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
      End If
      '描画する（画像が縮小される）
      g.DrawImage(Image, dr, sr, GraphicsUnit.Pixel)
    Catch ex As Exception
    Finally
      If g IsNot Nothing Then g.Dispose()
    End Try
    Return dst
  End Function
  Public Function Save(ByVal fn As String) As Boolean
    Dim ret As Boolean = False
    Try
      Using fs As New FileStream(fn, FileMode.Create, FileAccess.Write)
        ' The serialized form carries ImageFileName, ImageMemory, Dot, Dpi, Margine, ClipRect and
        ' Labels; the other properties are XmlIgnore, and mfmt_text is not written.
        Dim xs = New Xml.Serialization.XmlSerializer(GetType(clsGridImage))
        ' Load applies the same compression test to the file name, so a file is read back the same
        ' way it was written.
        If clsFileName.IsCompressType(clsFileName.enFileType.GridImage, fn) Then
          Using zip As New IO.Compression.GZipStream(fs, Compression.CompressionMode.Compress)
            xs.Serialize(zip, Me)
          End Using
        Else
          xs.Serialize(fs, Me)
        End If
        ' Reached only after serializing succeeds, so FileName changes only on success; EditFlag
        ' is left as it was.
        mfile_name = fn
        ret = True
      End Using
    Catch ex As Exception

    End Try
    Return ret
  End Function
  Public Function Load(ByVal fpath As String, ByVal gname As String) As Boolean
    Dim ret As Boolean = False
    Try
      ' Searches fpath and its subfolders for a grid image named gname; an empty result becomes an
      ' exception that the Catch turns into False.
      Dim fn As String = clsFileName.SearchFile(clsFileName.enFileType.GridImage, gname, fpath, SearchOption.AllDirectories, False)
      If fn.Length = 0 Then Throw New Exception(String.Format(clsMessage.Text("組画像ファイルがありません - {0}"), gname))
      Using fs As New FileStream(fn, FileMode.Open, FileAccess.Read)
        Dim xs = New Xml.Serialization.XmlSerializer(GetType(clsGridImage))
        Dim wc As clsGridImage
        If clsFileName.IsCompressType(clsFileName.enFileType.GridImage, fn) Then
          Using zip As New IO.Compression.GZipStream(fs, Compression.CompressionMode.Decompress)
            wc = xs.Deserialize(zip)
          End Using
        Else
          wc = xs.Deserialize(fs)
        End If
        ' Copies fields from the temporary instance into this one, so existing references to this
        ' object stay valid.
        With wc
          medit_flag = False
          mimage_file = .mimage_file
          mimage_memory = .mimage_memory
          ' The previous image is disposed before the loaded one takes its place, and the
          ' temporary's reference is then cleared so the image belongs only to this object.
          If mimage IsNot Nothing Then mimage.Dispose()
          mimage = .mimage
          .mimage = Nothing
          mdot = .mdot
          mdpi = .mdpi
          mmargine = .mmargine
          mclip = .mclip
          mlabel = .mlabel
        End With
      End Using
      ' Records the path that was found, not the gname that was searched for.
      mfile_name = fn
      ret = True
    Catch ex As Exception
    End Try
    Return ret
  End Function

  ''' <summary>
  ''' Builds mg*mc labels numbered row by row. Each axis is raised to at least one, so with no image
  ''' (size 0) there is a single label "0"; 6 rows by 9 columns gives labels "0" to "53".
  ''' </summary>
  Private Sub init_label()
    Dim i, j, mg, mc As Integer
    mg = ImageHeight() \ mdot.Height
    mc = ImageWidth() \ mdot.Width
    Dim cnt As Integer = 0
    If mg < 1 Then mg = 1
    If mc < 1 Then mc = 1
    ReDim mlabel(mg * mc - 1)
    For i = 0 To mg - 1
      For j = 0 To mc - 1
        mlabel(cnt) = cnt.ToString(mfmt_text)
        cnt += 1
      Next
    Next
  End Sub
End Class

''' <summary>
''' 複数の画像を持つクラス
''' </summary>
''' <remarks></remarks>
Public Class clsGroupImage
  Implements IDisposable

  'Classの定義
  '１グループに複数の画像を持たせる

  Private mfile_name As String = ""         '名称
  Private medit_flag As Boolean = False     '編集フラグ
  ''' <summary>
  ''' Serialized directly by Save and Load; items are found by their Group and Label pair.
  ''' </summary>
  Private mimage_items As List(Of clsGroupImageItem)
  ''' <summary>
  ''' Built on the first read of GroupNames and then kept; GroupItemUpdate, Remove and Load leave it
  ''' unchanged, so it lists the groups as they were at that first read until GroupNames is set to
  ''' Nothing.
  ''' </summary>
  Private mgroup_names As List(Of String) = Nothing

  ''' <summary>
  ''' One picture with its source path, group and label; the setters and the file constructor
  ''' upper-case group and label.
  ''' </summary>
  Public Class clsGroupImageItem
    Implements IDisposable

    ''' <summary>
    ''' XmlIgnore and set only to an empty string by the code here.
    ''' </summary>
    Private mparent_path As String = ""
    Private moriginal_path As String = ""
    Private mgroup As String = ""
    Private mlabel As String = ""
    Private mimage As Image = Nothing
    Private mimage_memory As Byte() = Nothing

    Public Sub New()
      'instance作成
    End Sub
    ''' <summary>
    ''' Takes the group from the folder that holds the file and the label from the file name without
    ''' extension, both upper-cased: pics\Birds\owl.png gives group "BIRDS" and label "OWL".
    ''' </summary>
    Public Sub New(ByVal fn As String)
      'インスタンス作成
      mimage = ImageFromFile(fn, mimage_memory)

      mparent_path = ""             'parent_path
      moriginal_path = fn
      mgroup = clsFileName.GetFileName(clsFileName.GetDirectoryName(fn, ""), "").ToUpper      'group
      mlabel = clsFileName.GetFileNameWithoutExtension(fn, "").ToUpper        'label
    End Sub
    ''' <summary>
    ''' Stores the given image object itself plus its bytes from ImageToByte; group and label stay
    ''' empty, so IndexOf cannot match this item until both are set.
    ''' </summary>
    Public Sub New(ByVal img As Image)
      'インスタンス作成
      mimage = img
      mimage_memory = ImageToByte(img)

      mparent_path = ""             'parent_path
      moriginal_path = ""
      mgroup = ""      'group
      mlabel = ""        'label
    End Sub


    ''' <summary>
    ''' Same single-run release as clsGridImage: the image is disposed and the byte buffer is
    ''' dropped.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
      If Me.disposedValue Then Return
      If (mimage IsNot Nothing) Then
        mimage.Dispose()
        mimage = Nothing
      End If
      If (mimage_memory IsNot Nothing) Then
        mimage_memory = New Byte(0) {}
        mimage_memory = Nothing
      End If
      Me.disposedValue = True
    End Sub
    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
      ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
      Me.Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub
    Private disposedValue As Boolean = False

    <XmlIgnore()> Public Property Image() As Image
      Get
        ' Decodes the bytes on the first read and caches the result.
        If mimage Is Nothing AndAlso mimage_memory IsNot Nothing Then mimage = ImageFromByte(mimage_memory)
        Return mimage
      End Get
      Set(ByVal value As Image)
        mimage = value
      End Set
    End Property
    ''' <summary>
    ''' This is what Save serializes for an item, since Image is XmlIgnore; the setter decodes the
    ''' bytes at once.
    ''' </summary>
    Public Property ImageMemory() As Byte()
      Get
        Return mimage_memory
      End Get
      Set(ByVal value As Byte())
        mimage_memory = value
        mimage = ImageFromByte(mimage_memory)
      End Set
    End Property


    <XmlIgnore()> Public Property ParentPath() As String
      Get
        Return mparent_path
      End Get
      Set(ByVal value As String)
        mparent_path = value
      End Set
    End Property

    Public Property OriginalPath() As String
      Get
        Return moriginal_path
      End Get
      Set(ByVal value As String)
        moriginal_path = value
      End Set
    End Property

    Public Property Group() As String
      Get
        Return mgroup
      End Get
      Set(ByVal value As String)
        ' Upper-cased so that IndexOf and Labels, which compare exactly, match upper-case keys; a
        ' Nothing value throws.
        mgroup = value.ToUpper
      End Set
    End Property

    Public Property Label() As String
      Get
        Return mlabel
      End Get
      Set(ByVal value As String)
        mlabel = value.ToUpper
      End Set
    End Property

    ''' <summary>
    ''' Returns a new dsiz bitmap. When the sizes differ, the picture is drawn at the size from
    ''' clsShared.ImageSizeFit and centred: a 100×100 fit in 200×100 is placed at (50,0). Drawing
    ''' errors leave the bitmap blank.
    ''' </summary>
    Public Function ImageReSize(ByVal dsiz As Size) As Image
      '作成するイメージ
      Dim dst As New Bitmap(dsiz.Width, dsiz.Height)
      '描画先
      Dim dr As New Rectangle(New Point(0, 0), dsiz)
      '描画元
      Dim sr As New Rectangle(New Point(0, 0), Image.Size)

      '描画オブジェクトの作成
      Dim g As Graphics = Graphics.FromImage(dst)
      Try
        With g
          '拡大縮小する場合
          If dr.Size <> sr.Size Then
            '描画品質を最高にする
            '　最近傍補間よりも、バイキュービック法、バイリニア法のほうが、
            '　画質がいいです。完成度は、バイキュービック法 ＞ バイリニア法 ＞
            '　最近傍補間です
            '　バイキュービック法とバイリニア法は補間処理を行って、比較的に
            '　滑らかになります。それに比べて最近傍補間法は補間処理を行わないた
            '　め、ジャギーが発生します
            .CompositingMode = Drawing2D.CompositingMode.SourceCopy
            .CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            .InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            .PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            .SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            '縮尺を求める
            dr.Size = clsShared.ImageSizeFit(sr.Size, dr.Size)
            '移動量を求める
            dr.Location = New Point((dsiz.Width - dr.Width) \ 2, (dsiz.Height - dr.Height) \ 2)
          End If
          '描画する（画像が縮小される）
          .DrawImage(mimage, dr, sr, GraphicsUnit.Pixel)
        End With
      Catch ex As Exception
      Finally
        If g IsNot Nothing Then g.Dispose()
      End Try
      Return dst
    End Function

  End Class


  <XmlIgnore(), Browsable(False)> Public Property FileName() As String
    Get
      Return mfile_name
    End Get
    Set(ByVal Value As String)
      mfile_name = Value
    End Set
  End Property

  ''' <summary>
  ''' 編集Flag
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <XmlIgnore(), Browsable(False), System.ComponentModel.Category("全般"), PropertyDisplayName("編集フラグ")> _
  Public Property EditFlag() As Boolean
    Get
      Return medit_flag
    End Get
    Set(ByVal Value As Boolean)
      medit_flag = Value
    End Set
  End Property

  ''' <summary>
  ''' Exposes the live list, not a copy, so outside changes bypass the group name cache.
  ''' </summary>
  <XmlIgnore(), Browsable(False)> Public Property GroupItems() As List(Of clsGroupImageItem)
    Get
      Return mimage_items
    End Get
    Set(ByVal value As List(Of clsGroupImageItem))
      mimage_items = value
    End Set
  End Property

  <XmlIgnore(), Browsable(False)> Public Property GroupNames() As List(Of String)
    Get
      ' Lists distinct groups in first-seen order; it throws if the item list is Nothing, as it is
      ' after Dispose.
      If mgroup_names Is Nothing Then
        mgroup_names = New List(Of String)
        Dim grp_name As String
        For Each itm As clsGroupImageItem In mimage_items
          grp_name = itm.Group
          If mgroup_names.IndexOf(grp_name) < 0 Then mgroup_names.Add(grp_name)
        Next
      End If
      Return mgroup_names
    End Get
    Set(ByVal value As List(Of String))
      mgroup_names = value
    End Set
  End Property

  ''' <summary>
  ''' Adds the item and returns True when its group and label are new; otherwise it disposes the old
  ''' item, puts the new one in its place and returns False.
  ''' </summary>
  Public Function GroupItemUpdate(ByVal itm As clsGroupImageItem) As Boolean
    Dim sts As Boolean = False
    Dim idx As Integer = Me.IndexOf(itm.Group, itm.Label)
    If idx < 0 Then
      mimage_items.Add(itm)
      sts = True
    Else
      mimage_items(idx).Dispose()
      mimage_items(idx) = Nothing
      mimage_items(idx) = itm
    End If
    Return sts
  End Function


  ''' <summary>
  ''' Starts with an empty list so that IndexOf, GroupItemUpdate and Save work before any Load.
  ''' </summary>
  Public Sub New()
    mimage_items = New List(Of clsGroupImageItem)
  End Sub

  Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
    If Me.disposedValue Then Return
    ' Each item is disposed along with its image, then the list and name cache are dropped.
    If disposing Then
      If (Me.mimage_items IsNot Nothing) Then
        For Each itm As clsGroupImageItem In Me.mimage_items
          itm.Dispose()
        Next
        Me.mimage_items = Nothing
      End If
      Me.mgroup_names = Nothing
    End If
    Me.disposedValue = True
  End Sub
  Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
    ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
    Me.Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
  Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

#Region " Group Class Property"
  Public Function IndexOf(ByVal itm As clsGroupImageItem) As Integer
    Return IndexOf(itm.Group, itm.Label)
  End Function
  ''' <summary>
  ''' Linear search with exact, case-sensitive comparison, returning the first match; it returns -1
  ''' if either key is empty or the list is Nothing, so callers pass upper-case keys.
  ''' </summary>
  Public Function IndexOf(ByVal group As String, ByVal name As String) As Integer
    Dim idx As Integer = -1
    Dim cnt As Integer = 0
    If mimage_items IsNot Nothing AndAlso group.Length > 0 AndAlso name.Length > 0 Then
      For Each itm As clsGroupImageItem In mimage_items
        With itm
          If .Group = group AndAlso .Label = name Then
            idx = cnt
            Exit For
          End If
        End With
        cnt += 1
      Next
    End If
    Return idx
  End Function
  ''' <summary>
  ''' Returns the labels of one group in list order, or an empty array (not Nothing) when there are
  ''' none.
  ''' </summary>
  Public Function Labels(ByVal group As String) As String()
    Dim lbls As String() = {}
    Dim cls As New List(Of String)
    If mimage_items IsNot Nothing AndAlso group.Length > 0 Then
      For Each itm As clsGroupImageItem In mimage_items
        With itm
          If .Group = group Then cls.Add(.Label)
        End With
      Next
    End If
    If cls.Count > 0 Then lbls = cls.ToArray
    Return lbls
  End Function
  ''' <summary>
  ''' Disposes the item before removing it, so images taken from it earlier can no longer be used.
  ''' </summary>
  Public Function Remove(ByVal grp As String, ByVal label As String) As Boolean
    Dim ret As Boolean = False
    Dim idx As Integer = IndexOf(grp, label)
    If idx >= 0 Then
      With mimage_items
        .Item(idx).Dispose()
        .RemoveAt(idx)
      End With
      ret = True
    End If
    Return ret
  End Function
#End Region

#Region " Group Item Property"
  ''' <summary>
  ''' イメージ取得
  ''' </summary>
  ''' <param name="idx"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function Item(ByVal idx As Integer) As Image
    ' Returns the item's own cached image, not a copy; an index out of range throws.
    Return mimage_items(idx).Image
  End Function
  ''' <summary>
  ''' イメージ取得（サイズ変更）
  ''' </summary>
  ''' <param name="idx"></param>
  ''' <param name="dsiz"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function Item(ByVal idx As Integer, ByVal dsiz As Size) As Image
    ' The resized bitmap is new and belongs to the caller.
    Return mimage_items(idx).ImageReSize(dsiz)
  End Function
#End Region

#Region "File Handling"
  Public Function Save(ByVal fname As String) As Boolean
    Dim ret As Boolean = False
    Try
      Using fs As New FileStream(fname, FileMode.Create)
        ' Each item writes ImageMemory, OriginalPath, Group and Label; Image and ParentPath are
        ' XmlIgnore, and the group name cache is not saved.
        Dim xs = New Xml.Serialization.XmlSerializer(GetType(List(Of clsGroupImageItem)))
        If clsFileName.IsCompressType(clsFileName.enFileType.GroupImage, fname) Then
          Using zip As New IO.Compression.GZipStream(fs, Compression.CompressionMode.Compress)
            xs.Serialize(zip, mimage_items)
          End Using
        Else
          xs.Serialize(fs, mimage_items)
        End If
      End Using
      mfile_name = fname
      ret = True
    Catch ex As Exception
      ' Unlike Load, a save failure is shown to the user in a message box before False is
      ' returned.
      MsgBox(String.Format(clsMessage.Text("グループ画像ファイルを保存できません - {0}\n{1}", True), fname, ex.Message), MsgBoxStyle.Critical)
    End Try
    Return ret
  End Function

  ''' <summary>
  ''' Deserializes into a local list first and disposes the current items only after that succeeds,
  ''' so a failed load leaves the present contents intact.
  ''' </summary>
  Public Function Load(ByVal fpath As String, ByVal fname As String) As Boolean
    Dim ret As Boolean = False
    Try
      Dim fn = clsFileName.SearchFile(clsFileName.enFileType.GroupImage, fname, fpath, SearchOption.AllDirectories, False)
      If fn.Length = 0 Then Throw New Exception(clsMessage.Text("ファイルがありません"))
      Dim items As List(Of clsGroupImageItem)
      Using fs As New FileStream(fn, FileMode.Open, FileAccess.Read)
        Dim xs = New Xml.Serialization.XmlSerializer(GetType(List(Of clsGroupImageItem)))
        If clsFileName.IsCompressType(clsFileName.enFileType.GroupImage, fn) Then
          Using zip As New IO.Compression.GZipStream(fs, Compression.CompressionMode.Decompress)
            items = xs.Deserialize(zip)
          End Using
        Else
          items = xs.Deserialize(fs)
        End If
      End Using
      If mimage_items IsNot Nothing Then
        For Each itm As clsGroupImageItem In mimage_items
          itm.Dispose()
        Next
      End If
      mimage_items = items
      mfile_name = fn
      ret = True
    Catch ex As Exception
    End Try
    Return ret
  End Function
#End Region
End Class
End Namespace
