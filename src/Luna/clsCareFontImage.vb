' Renders single characters of a care-symbol font to bitmaps and keeps a name for each glyph slot,
' with both persisted as XML. Setting CareFontName refreshes the character string that drives
' Count, label initialisation and the glyph index used by Item. Item draws through GDI on the
' bitmap's device context, using a font from gdi_create_font. Save and Load write and read the
' CareFontName and Labels properties, gzip-compressed when clsFileName says so. Labels can be
' looked up by index or by name, and the name lookup feeds back into the index-based Item.
Namespace Luna

''' <summary>
'''  洗濯絵文字の画像ファイル
''' </summary>
<Serializable(), _
 System.ComponentModel.TypeConverter(GetType(Luna.PropertyDisplayConverter))> _
Public Class clsCareFontImage
	Implements IDisposable

#Region "--- Private 変数 ----"

	Private mfile_name As String		'	ファイル名
	Private medit_flag As Boolean		'	編集フラグ
	Private mcare_font_name As String	'	洗濯絵文字フォント名
	Private msize As System.Drawing.Size	'	生成時のサイズ
	''' <summary>
	''' Slot names are parallel to mfont_chars, so label i names the glyph at character position i.
	''' </summary>
	Private mlabel() As String			'	各分割画像の名前
	''' <summary>
	''' Format string for default labels, so index 5 becomes "005".
	''' </summary>
	Private mfmt_text As String			'	ラベルの文字
	Private mfont_chars As String	'	使用する文字群
	Private disposedValue As Boolean	' 重複する呼び出しを検出するには

#End Region

#Region "---- Constractor / Destractor ----"

	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
			End If
		End If
		Me.disposedValue = True
	End Sub

	' Visual Basic でこのコードは、破棄可能なパターンを正しく実装できるように追加されました。
	Public Sub Dispose() Implements IDisposable.Dispose
		' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub


	Public Sub New()
		Me.mcare_font_name = ""
		Me.mfont_chars = ""
		' Count reads mcare_font_name.Length, so it starts as an empty string rather than Nothing.
		Me.mfmt_text = "000"
	End Sub


#End Region

#Region "----- パブリック プロパティ -----"

	<System.Xml.Serialization.XmlIgnore()> _
	<System.ComponentModel.Browsable(False)> _
 Public Property FileName() As String
		Get
			Return (Me.mfile_name)
		End Get
		Set(ByVal Value As String)
			Me.mfile_name = Value
		End Set
	End Property

	<System.ComponentModel.Category("全般")> _
	<System.Xml.Serialization.XmlIgnore()> _
	<System.ComponentModel.Browsable(False)> _
	<PropertyDisplayName("編集フラグ")> _
	Public Property EditFlag() As Boolean
		Get
			Return (Me.medit_flag)
		End Get
		Set(ByVal Value As Boolean)
			Me.medit_flag = Value
		End Set
	End Property

	<PropertyDisplayName("フォント名")> _
	<System.ComponentModel.Category("全般")> _
	Public Property CareFontName() As String
		Get
			Return (Me.mcare_font_name)
		End Get
		Set(ByVal Value As String)
			Me.mcare_font_name = Value
			' Count, init_label and Item all depend on this character string, so it is recomputed
			' whenever the font changes.
			Me.mfont_chars = clsCareFontGDI.FontChars(Me.mcare_font_name)
		End Set
	End Property

	<System.ComponentModel.Description("各分割画像の名称")> _
	<System.ComponentModel.Category("全般")> _
	<PropertyDisplayName("ラベル")> _
	Public Property Labels() As String()
		Get
			Return (Me.mlabel)
		End Get
		Set(ByVal Value() As String)
			Me.mlabel = Value
		End Set
	End Property

	''' <summary>
	''' When an index has no stored label, the getter returns the formatted index instead. For
	''' example, index 7 with three labels gives "007".
	''' </summary>
	Default Public Property Label(ByVal idx As Integer) As String
		Get
			Dim nm As String = idx.ToString(Me.mfmt_text)

			If (Me.mlabel Is Nothing) Then
				' The labels are created lazily, sized by Count, before the requested entry is
				' read.
				init_label()
				nm = Me.mlabel(idx)
			ElseIf (Me.mlabel.GetLength(0) > idx) Then
				nm = Me.mlabel(idx)
			End If

			Return (nm)
		End Get
		Set(ByVal Value As String)
			If (Me.mlabel Is Nothing) Then init_label()
			' Stored upper-case so that the name lookup in Item, which upper-cases its query, can
			' match it.
			Me.mlabel(idx) = Value.ToUpper
			Me.medit_flag = True
		End Set
	End Property


#End Region

#Region "----- パブリック メソッド -----"

	''' <summary>
	'''  登録数を返す
	''' </summary>
	Public Function Count() As Integer
		Dim cnt As Integer = (0)

		' With no font name, Count reports zero regardless of mfont_chars.
		If (Me.mcare_font_name.Length > 0) Then
			cnt = (Me.mfont_chars.Length)
		End If

		Return (cnt)

	End Function

	''' <summary>
	'''  指定名称の画像を返す
	''' </summary>
	''' <param name="nm">画像名</param>
	''' <param name="dsiz">取得する画像サイズ</param>
	Public Function Item(ByVal nm As String, ByVal dsiz As System.Drawing.Size) As System.Drawing.Image
		If (Not Me.mlabel Is Nothing) Then
			' The exact match runs against the labels as stored. Labels assigned as a whole array
			' through Labels are not upper-cased, unlike those set through the indexer.
			Dim idx As Integer = Array.IndexOf(Me.mlabel, nm.ToUpper)

			If (idx >= 0) Then
				Return (Item(idx, dsiz))
			End If
		End If

		Return (Nothing)

	End Function

	''' <summary>
	'''  指定インデックスの画像を返す
	''' </summary>
	''' <param name="idx">インデックス</param>
	Public Function Item(ByVal idx As Integer) As System.Drawing.Image
		' Uses the size held in msize.
		Return (Item(idx, Me.msize))
	End Function		' Item()

	''' <summary>
	'''  指定インデックスの画像を返す
	''' </summary>
	''' <param name="idx">インデックス</param>
	''' <param name="dsiz">取得する画像サイズ</param>
	Public Function Item(ByVal idx As Integer, ByVal dsiz As System.Drawing.Size) As System.Drawing.Image
		Dim ret_img As System.Drawing.Bitmap
		Dim siz As System.Drawing.Size = (dsiz)

		' A zero width makes a square bitmap. For example, (0, 32) gives 32x32, while the font is
		' still built from the unadjusted dsiz.
		If (siz.Width = 0) Then siz.Width = (dsiz.Height)

		ret_img = (New System.Drawing.Bitmap(siz.Width, siz.Height))

		Using gr As System.Drawing.Graphics = (System.Drawing.Graphics.FromImage(ret_img))
			Try
				Dim hdc As IntPtr = gr.GetHdc
				Dim font As IntPtr = gdi_create_font(hdc, dsiz)
				Dim fontOld As IntPtr = (IntPtr.Zero)
				Dim hBrush As IntPtr

				If (font <> IntPtr.Zero) Then
					' The previous font is kept so it can be reselected before the created font is
					' deleted.
					fontOld = GDI.SelectObject(hdc, font)
				End If

				hBrush = GDI.CreateSolidBrush(GDI.ColorToCOLORREF(Color.White))

				' The whole bitmap is painted white first, and the glyph is then drawn over it
				' with a transparent background.
				GDI.FillRect(hdc, New Rectangle(0, 0, ret_img.Width, ret_img.Height), hBrush)
				GDI.DeleteObject(hBrush)

				' 文字は透過して描画
				GDI.SetBkMode(hdc, GDI.TRANSPARENT)
				GDI.SetMapMode(hdc, GDI.MM_TEXT)

				GDI.SetTextColor(hdc, GDI.ColorToCOLORREF(Color.Black))
				' Draws one character, the glyph at position idx of the font's character string,
				' at the top-left corner.
				GDI.TextOut(hdc, 0, 0, mfont_chars.Chars(idx).ToString(), 1)

				If (fontOld <> IntPtr.Zero) Then
					GDI.SelectObject(hdc, fontOld)
				End If
				If (font <> IntPtr.Zero) Then
					GDI.DeleteObject(font)
				End If
				' The HDC must be released before the Graphics is disposed. If any step throws,
				' the exception is swallowed and the bitmap is returned as drawn so far.
				gr.ReleaseHdc(hdc)
			Catch ex As Exception
			End Try
		End Using

		Return (ret_img)

	End Function


	''' <summary>
	'''  ファイル保存処理
	''' </summary>
	''' <param name="fn">保存先ファイル名</param>
	Public Function Save(ByVal fn As String) As Boolean
		Dim ret_val As Boolean = (False)

		Try
			Using fs As System.IO.FileStream = (New System.IO.FileStream(fn, System.IO.FileMode.Create, System.IO.FileAccess.Write))
				Dim xmls As Xml.Serialization.XmlSerializer = (New Xml.Serialization.XmlSerializer(GetType(clsCareFontImage)))

				' The compression choice depends on the target file name, and the same check
				' decides decompression in Load.
				If (clsFileName.IsCompressType(clsFileName.enFileType.CareFontImage, fn)) Then
					Using gzipStream As System.IO.Compression.GZipStream = (New System.IO.Compression.GZipStream(fs, System.IO.Compression.CompressionMode.Compress))
						xmls.Serialize(gzipStream, Me)
					End Using
				Else
					xmls.Serialize(fs, Me)
				End If

				' FileName is recorded only after serialisation succeeds. Any exception leaves it
				' unchanged and makes Save return False.
				Me.mfile_name = (fn)
				ret_val = (True)
			End Using
		Catch ex As Exception
		End Try

		Return (ret_val)

	End Function


	''' <summary>
	'''  ロード処理
	''' </summary>
	''' <param name="fpath">ロードファイル設置ディレクトリ</param>
	''' <param name="gname">ロードするグループ用ファイル名</param>
	Public Function Load(ByVal fpath As String, ByVal gname As String) As Boolean
		Dim ret_val As Boolean = (False)

		Try
			' The search covers fpath and all its subdirectories, and an empty result means no
			' file was found.
			Dim fn As String = (clsFileName.SearchFile(clsFileName.enFileType.CareFontImage, gname, fpath, System.IO.SearchOption.AllDirectories, False))

			If (fn.Length = 0) Then
				' This exception is caught below, so Load returns False rather than propagating
				' it.
				Throw (New Exception(String.Format(clsMessage.Text("洗濯絵文字ファイルがありません - {0}"), gname)))
			End If

			Using fs As System.IO.FileStream = (New System.IO.FileStream(fn, System.IO.FileMode.Open, System.IO.FileAccess.Read))
				Dim xmls As Xml.Serialization.XmlSerializer = (New Xml.Serialization.XmlSerializer(GetType(clsCareFontImage)))
				Dim newObj As clsCareFontImage

				If (clsFileName.IsCompressType(clsFileName.enFileType.CareFontImage, fn)) Then
					Using gzipStream As System.IO.Compression.GZipStream = (New System.IO.Compression.GZipStream(fs, System.IO.Compression.CompressionMode.Decompress))
						newObj = CType(xmls.Deserialize(gzipStream), clsCareFontImage)
					End Using
				Else
					newObj = (CType(xmls.Deserialize(fs), clsCareFontImage))
				End If

				With (newObj)
					Me.medit_flag = (False)
					' The font name is assigned through the property so that the character string
					' is recomputed for the loaded font.
					Me.CareFontName = (.CareFontName)
					Me.Labels = (.Labels)
				End With
			End Using
			Me.mfile_name = (fn)
			ret_val = (True)
		Catch ex As Exception
		End Try

		Return ret_val

	End Function


#End Region

#Region "----- Private メソッド -----"

	Private Sub init_label()
		' If Count is zero, this gives an empty array.
		ReDim mlabel(Count() - 1)

		For i As Integer = (0) To (mlabel.Length - 1)
			mlabel(i) = (i.ToString(mfmt_text))
		Next
	End Sub

	''' <summary>
	'''  GDI 用にフォントのハンドルを返す処理
	''' </summary>
	''' <param name="hdc">操作対象の HDC</param>
	''' <param name="siz">画像のサイズ</param>
	Private Function gdi_create_font(ByVal hdc As IntPtr, ByVal siz As System.Drawing.Size) As IntPtr
		Dim ret As IntPtr = (IntPtr.Zero)
		Dim lf As New clsFont.LOGFONT()

		lf.lfHeight = (siz.Height)
		' When width equals height, a width of 0 lets GDI choose the aspect. Otherwise half the
		' width is used, so (40, 32) gives a width of 20.
		lf.lfWidth = If((siz.Width = siz.Height), 0, siz.Width \ 2)
		lf.lfEscapement = (0)
		lf.lfOrientation = (0)
		lf.lfWeight = (GDI.FW_DONTCARE)
		lf.lfItalic = (0)
		lf.lfUnderline = (0)
		lf.lfStrikeOut = (0)
		lf.lfCharSet = (FontCharSet.DEFAULT)
		lf.lfOutPrecision = (GDI.OUT_TT_PRECIS)
		lf.lfClipPrecision = (0)
		lf.lfQuality = (GDI.ANTIALIASED_QUALITY)
		lf.lfPitchAndFamily = (GDI.DEFAULT_PITCH)
		lf.lfClipPrecision = (0)
		lf.lfFaceName = (Me.mcare_font_name)

		' フォントのハンドルを取得
		ret = (GDI.CreateFontIndirect(lf))

		Return (ret)

	End Function		' gdi_create_font()


#End Region

End Class		' clsCareFontImage

End Namespace
