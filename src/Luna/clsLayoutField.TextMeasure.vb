' Measures how a field's text lays out on a GDI device context, and supplies property-grid helpers
' and enums for the field. gdi_measure_string_ex creates and selects a font, then hands off to
' gdi_measure_string1 (no alignment) or gdi_measure_string2 (aligned). Both walk the per-character
' boxes of a clsMeasureCharacterRanges built by gdi_measure_character_ranges. With autosize on,
' the ex method repeats the measurement at a smaller font scale until the text height fits.
' gdi_measure_text_2 measures for a Graphics object by taking its HDC and releasing it afterwards.
' The nested converters fill property-grid dropdowns and summaries from the field and its parent
' label.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Drawing

Namespace Luna

	Partial Public Class clsLayoutField
		Implements IDisposable

		''' <summary>
		''' Returns the text's bounding box in device pixels and sets lines, info and hfnt. hfnt is
		''' passed back still alive: only fonts from rejected shrink steps are deleted, so the
		''' caller owns the one used for the returned measurement. The previous font is selected
		''' back into ghdc after each pass, so the DC keeps its original font.
		''' </summary>
		Private Function gdi_measure_string_ex(ByVal ghdc As IntPtr, ByVal str As String, ByVal siz As Size, ByVal fmt As StringFormatFlags, ByVal align As clsLayoutFormat.enAlignment, ByRef lines As Integer, ByRef hfnt As IntPtr, ByRef info As clsMeasureCharacterRanges.stMeasureStringInfo()) As RectangleF
			Dim rct As RectangleF
			Dim hfnt_old As IntPtr
			' Scale 1 is the field's own font size; each shrink step multiplies it by
			' TextAutosizeScaleValue / 100.
			Dim scale As Single = 1
			hfnt_old = IntPtr.Zero
			' In MM_TEXT, measured rectangles are in device pixels.
			GDI.SetMapMode(ghdc, GDI.MM_TEXT)
			Do
				' A fresh font is made for each scale, because the size is fixed when the font is
				' created.
				hfnt = gdi_create_font(ghdc, scale)
				If hfnt <> IntPtr.Zero Then hfnt_old = GDI.SelectObject(ghdc, hfnt)
				If align = clsLayoutFormat.enAlignment.No Then
					rct = gdi_measure_string1(ghdc, str, siz, fmt, lines, info)
				Else
					rct = gdi_measure_string2(ghdc, str, siz, fmt, align, lines, info)
				End If
				If hfnt_old <> IntPtr.Zero Then GDI.SelectObject(ghdc, hfnt_old)
				' Without autosize the first measurement is final, even if it overflows siz.
				If mtext_autosize = enTextAutosize.No Then Exit Do
				' The text fits once the measured height is strictly below the available height;
				' an equal height still triggers another shrink.
				If rct.Height < siz.Height Then Exit Do
				' Example: with TextAutosizeScaleValue 90, the scales run 1, 0.9, 0.81, and so on,
				' and each is checked against the limits below.
				Dim next_scale As Single = scale * CSng(TextAutosizeScaleValue / 100.0)
				' A percentage of 100 or more never shrinks and would loop forever, so a next scale
				' >= 1 stops it. It also stops once the next scale would be 0.1 or less. Both cases
				' record a non-fatal error and keep the last measurement and its scale.
				If next_scale >= 1 OrElse next_scale <= 0.1 Then
					mparent_label.ErrorListAdd(False, Me, clsMessage.Text("サイズ自動調整(縮小)の限界に達しました"), str)
					Exit Do
				End If
				scale = next_scale
				' Only a font that was measured and rejected is deleted here. On an exit the
				' current font stays in hfnt for the caller.
				If hfnt <> IntPtr.Zero Then
					GDI.DeleteObject(hfnt)
					hfnt = IntPtr.Zero
				End If
			Loop
			' The scaled point size is recorded, rounded to one decimal. Example: FontSizePoint 10
			' at scale 0.81 gives 8.1. If that falls below TextAutosizeLimitPoint, say 8.5, a
			' fatal error entry is added, though the rectangle is still returned.
			If mtext_autosize = enTextAutosize.Shrink Then
				TextAutosizeScaledPoint = CSng(Math.Round(FontSizePoint * scale, 1))
				If FontSizePoint * scale < TextAutosizeLimitPoint Then
					mparent_label.ErrorListAdd(True, Me, String.Format(clsMessage.Text("サイズ自動調整の最小サイズを下回りました({0:0.0} < {1:0.0}ポイント)"), FontSizePoint * scale, TextAutosizeLimitPoint), str)
				End If
			End If
			Return rct
		End Function

		''' <summary>
		''' Measures unaligned text. Returns the union of every visible character box, padded by 2
		''' pixels in width and 1 in height, and counts lines by changes in a character's Y
		''' position.
		''' </summary>
		Private Function gdi_measure_string1(ByVal ghdc As IntPtr, ByVal str As String, ByVal siz As Size, ByVal fmt As StringFormatFlags, ByRef lines As Integer, ByRef info As clsMeasureCharacterRanges.stMeasureStringInfo()) As RectangleF
			Dim info_list As List(Of clsMeasureCharacterRanges.stMeasureStringInfo)
			Dim rct As RectangleF
			' The character boxes come from the wrapping and kinsoku layout in
			' gdi_measure_character_ranges, not from the fmt flags, which this method never reads.
			Dim mcr As clsMeasureCharacterRanges = gdi_measure_character_ranges(ghdc, str, siz)
			info_list = New List(Of clsMeasureCharacterRanges.stMeasureStringInfo)
			rct = RectangleF.Empty
			Dim last_y As Single = 0
			Dim ch_info As clsMeasureCharacterRanges.stMeasureStringInfo
			Dim ch_rct As RectangleF
			With mcr
				ch_info = Nothing
				While .GetChar(ch_info)
					ch_rct = ch_info.rct
					' Characters with empty boxes and control characters are left out of the
					' bounds, the line count and info.
					If Not ch_rct.IsEmpty Then
						Select Case ch_info.chr
							Case vbCr, vbLf, vbNullChar, vbTab, vbBack, vbFormFeed, vbVerticalTab
							Case Else
								' The first kept character starts the union and sets lines to 1.
								' When nothing is kept, rct stays empty and lines keeps whatever
								' value the caller passed in.
								If info_list.Count = 0 Then
									last_y = ch_rct.Y
									rct = ch_rct
									lines = 1
								Else
									' A new line is counted only when Y differs from the previous
									' kept character. A wrapped line that returns to an earlier Y
									' would not be counted again.
									If last_y <> ch_rct.Y Then
										last_y = ch_rct.Y
										lines += 1
									End If
									rct = RectangleF.Union(rct, ch_rct)
								End If
								ch_info.rct = ch_rct
								info_list.Add(ch_info)
						End Select
					End If
				End While
			End With
			' The info array is replaced only when the caller passed a non-Nothing array, so
			' passing Nothing skips collecting character details.
			If info IsNot Nothing Then info = info_list.ToArray
			rct.Width += 2
			rct.Height += 1
			' FoldError from the layout pass is reported as a fatal entry, but the measurement is
			' still returned.
			If mcr.FoldError Then
				ParentLabel.ErrorListAdd(True, Me, clsMessage.Text("2つ折りできない改行位置が設定されています"), str)
			End If
			Return rct
		End Function

		''' <summary>
		''' Measures aligned text. Characters are grouped into lines by Y position, each line's own
		''' width is measured, and every character box is shifted horizontally to left, centre or
		''' right alignment within siz.Width. Only horizontal alignment is handled here; the Top,
		''' Center and Bottom variants are treated alike.
		''' </summary>
		Private Function gdi_measure_string2(ByVal ghdc As IntPtr, ByVal str As String, ByVal siz As Size, ByVal fmt As StringFormatFlags, ByVal align As clsLayoutFormat.enAlignment, ByRef lines As Integer, ByRef info As clsMeasureCharacterRanges.stMeasureStringInfo()) As RectangleF
			Dim info_list As List(Of clsMeasureCharacterRanges.stMeasureStringInfo)
			Dim rct As RectangleF
			Dim mcr As clsMeasureCharacterRanges = gdi_measure_character_ranges(ghdc, str, siz)
			Dim line_info As List(Of clsMeasureCharacterRanges.stMeasureStringInfo)
			Dim line_no As Integer
			Dim line_list As New List(Of List(Of clsMeasureCharacterRanges.stMeasureStringInfo))
			Dim line_rects As List(Of RectangleF)
			Dim offset_x As Single
			' The sentinel makes the first visible character always start a new line group.
			Dim last_y As Single = -10000
			line_info = Nothing
			Dim ch_info As clsMeasureCharacterRanges.stMeasureStringInfo
			Dim ch_rct As RectangleF
			Dim dx As Single
			With mcr
				ch_info = Nothing
				While .GetChar(ch_info)
					ch_rct = ch_info.rct
					Select Case ch_info.chr
						Case vbNullChar, vbCr, vbLf, vbTab, vbBack, vbFormFeed, vbVerticalTab
						Case Else
							' Here control characters are filtered before the emptiness test, and
							' a new group starts whenever Y changes from the previous kept
							' character.
							If Not ch_rct.IsEmpty Then
								If last_y <> ch_rct.Y Then
									last_y = ch_rct.Y
									If line_info IsNot Nothing Then line_list.Add(line_info)
									line_info = New List(Of clsMeasureCharacterRanges.stMeasureStringInfo)
								End If
								ch_info.rct = ch_rct
								line_info.Add(ch_info)
							End If
					End Select
				End While
				' The last group has no following Y change to close it, so it is added after the
				' loop.
				If line_info IsNot Nothing AndAlso line_info.Count > 0 Then line_list.Add(line_info)
			End With

			line_rects = New List(Of RectangleF)
			' Each line's width is the union of its character boxes, measured before any shift.
			' The shift for that line is computed from this width.
			For Each line As List(Of clsMeasureCharacterRanges.stMeasureStringInfo) In line_list
				Dim line_rct As RectangleF = RectangleF.Empty
				For Each line_ch As clsMeasureCharacterRanges.stMeasureStringInfo In line
					If line_rct.IsEmpty Then
						line_rct = line_ch.rct
					Else
						line_rct = RectangleF.Union(line_rct, line_ch.rct)
					End If
				Next
				line_rects.Add(line_rct)
			Next

			info_list = New List(Of clsMeasureCharacterRanges.stMeasureStringInfo)
			rct = RectangleF.Empty
			offset_x = 0
			' For centre and right alignment the result starts as a zero-height box of width
			' siz.Width at the origin. The unions below then always span from x 0 to at least
			' siz.Width, and from y 0 downward.
			Select Case align
				Case clsLayoutFormat.enAlignment.LeftTop, clsLayoutFormat.enAlignment.LeftCenter, clsLayoutFormat.enAlignment.LeftBottom
				Case clsLayoutFormat.enAlignment.CenterTop, clsLayoutFormat.enAlignment.CenterCenter, clsLayoutFormat.enAlignment.CenterBottom
					rct.Width = siz.Width
				Case clsLayoutFormat.enAlignment.RightTop, clsLayoutFormat.enAlignment.RightCenter, clsLayoutFormat.enAlignment.RightBottom
					rct.Width = siz.Width
			End Select

			line_no = 0
			For Each line As List(Of clsMeasureCharacterRanges.stMeasureStringInfo) In line_list
				If line.Count > 0 Then
					Select Case align
						Case clsLayoutFormat.enAlignment.LeftTop, clsLayoutFormat.enAlignment.LeftCenter, clsLayoutFormat.enAlignment.LeftBottom
							offset_x = 0
						Case clsLayoutFormat.enAlignment.CenterTop, clsLayoutFormat.enAlignment.CenterCenter, clsLayoutFormat.enAlignment.CenterBottom
							' Example: siz.Width 200, line width 120 and CharLocation.X 0 give
							' (200 - 120) / 2 = 40 pixels of shift. The value goes through
							' ScaleXfromPixel and back through ScaleXtoPixel before it is applied.
							offset_x = ScaleXfromPixel((siz.Width - line_rects(line_no).Width) / 2 - line(0).CharLocation.X * 2)
						Case clsLayoutFormat.enAlignment.RightTop, clsLayoutFormat.enAlignment.RightCenter, clsLayoutFormat.enAlignment.RightBottom
							' Example: siz.Width 200 and line width 120 give 80 pixels, so the
							' line ends at the right edge. A line wider than siz gives a negative
							' shift.
							offset_x = ScaleXfromPixel(siz.Width - line_rects(line_no).Width - line(0).CharLocation.X * 2)
					End Select
					dx = ScaleXtoPixel(offset_x)
					For Each out_ch As clsMeasureCharacterRanges.stMeasureStringInfo In line
						' out_ch is a copy of the list element, so the shifted box reaches only
						' the result union and info_list, not line_list.
						out_ch.rct.X += dx
						If rct.Width = 0 AndAlso rct.Height = 0 Then
							rct = out_ch.rct
						Else
							rct = RectangleF.Union(rct, out_ch.rct)
						End If
						info_list.Add(out_ch)
					Next
				End If
				line_no += 1
			Next
			' Unlike gdi_measure_string1, the line count is the number of Y groups, so it is 0
			' when no visible character exists.
			lines = line_list.Count
			If info IsNot Nothing Then info = info_list.ToArray
			' A negative X from a line wider than the box is clamped to 0, but the width is not
			' widened to compensate.
			If rct.X < 0 Then rct.X = 0
			rct.Width += 2
			rct.Height += 1
			If mcr.FoldError Then
				ParentLabel.ErrorListAdd(True, Me, clsMessage.Text("2つ折りできない改行位置が設定されています"), str)
			End If
			Return rct
		End Function

		''' <summary>
		''' 文字の配置を測る。siz(ピクセル)の幅で折り返す。行・文字の間隔は描画倍率と縮小率を掛けたピクセル、禁則・箇条書き・2つ折りはフィールドの設定。
		''' </summary>
		Private Function gdi_measure_character_ranges(ByVal ghdc As IntPtr, ByVal str As String, ByVal siz As Size) As clsMeasureCharacterRanges
			' Spacing values are field settings multiplied by the axis draw scale and by
			' mtext_measure_draw_scale, so they match the pixel space of siz and the selected
			' font.
			Dim k As Single = mtext_measure_draw_scale
			Dim info As New Uniscribe.strUniscribeFormatInfo
			info.width = siz.Width
			info.line_height = mtext_lineheight * mdraw_scale.Y * k
			info.line_gap = mtext_linegap * mdraw_scale.Y * k
			info.char_pitch = mtext_charpitch * mdraw_scale.X * k
			info.char_gap = mtext_chargap * mdraw_scale.X * k
			' A new kinsoku object is built per measurement from the field's type and custom
			' character sets, so settings changes take effect on the next measure.
			info.kinsoku = New clsKinsoku(mtext_kinsoku_type)
			info.kinsoku.AddCustomHeader = mtext_kinsoku_header
			info.kinsoku.AddCustomTrailer = mtext_kinsoku_trailer
			info.kinsoku.AddCustomOverTrail = mtext_kinsoku_overtrail
			info.itemize_header = mtext_itemize_header
			If TextKinsokuFold Then
				' 2つ折りは高さの半分で後半へ移す
				info.fold_position1 = siz.Height / 2.0F
				' Both fold positions use the same midpoint. Example: a siz.Height of 300 moves
				' the fold to 150 pixels.
				info.fold_position2 = siz.Height / 2.0F
				info.fold_crlf = TextKinsokuFoldCrLf
			End If
			Return New clsMeasureCharacterRanges(ghdc, str, info)
		End Function

		''' <summary>
		''' Measures txt with an explicitly named font and returns its pixel size. The result is
		''' Size.Empty when no character boxes come back.
		''' </summary>
		Private Function gdi_measure_text_2(ByVal g As Graphics, ByVal txt As String, ByVal fname As String, ByVal fsize As SizeF, ByVal fstyle As FontStyle, ByVal align As clsLayoutFormat.enAlignment, ByVal siz As Size) As Size
			Dim rct As RectangleF
			Dim flags As StringFormatFlags
			Dim hdc As IntPtr, hfnt As IntPtr
			Dim info As clsMeasureCharacterRanges.stMeasureStringInfo()
			Dim lines As Integer
			Dim hfnt_old As IntPtr
			Dim result As Size = Drawing.Size.Empty
			' An empty array rather than Nothing is passed, because the measuring helpers fill
			' info only when it is not Nothing, and the result below depends on its length.
			info = New clsMeasureCharacterRanges.stMeasureStringInfo() {}
			lines = 0
			hdc = IntPtr.Zero
			hfnt = IntPtr.Zero
			hfnt_old = IntPtr.Zero
			flags = StringFormatFlags.MeasureTrailingSpaces
			rct = RectangleF.Empty
			' An empty size uses the draw bounds without wrapping. A zero width also turns
			' wrapping off and takes the bounds width. A zero height keeps wrapping and takes the
			' bounds height.
			If siz.IsEmpty Then
				siz = mdraw_bounds.Size
				flags = flags Or StringFormatFlags.NoWrap
			ElseIf siz.Width = 0 Then
				siz.Width = mdraw_bounds.Size.Width
				flags = flags Or StringFormatFlags.NoWrap
			ElseIf siz.Height = 0 Then
				siz.Height = mdraw_bounds.Size.Height
			End If
			' The Graphics object must not be used until ReleaseHdc is called at the end, so all
			' the work between uses only the raw HDC.
			hdc = g.GetHdc
			hfnt = gdi_create_font(hdc, fname, fsize, fstyle, 0)
			If hfnt <> IntPtr.Zero Then hfnt_old = GDI.SelectObject(hdc, hfnt)
			GDI.SetMapMode(hdc, GDI.MM_TEXT)
			rct = gdi_measure_string(hdc, txt, siz, flags, align, lines, info)
			' The created font is deselected and deleted only when it was selected, so the DC gets
			' its previous font back before release.
			If hfnt_old <> IntPtr.Zero Then
				GDI.SelectObject(hdc, hfnt_old)
				GDI.DeleteObject(hfnt)
			End If
			' rct.Size.ToSize rounds each dimension up to whole pixels.
			If info.Length > 0 Then result = rct.Size.ToSize
			g.ReleaseHdc(hdc)
			Return result
		End Function

		'-------------------------------------------------------------------------------
		'デフォルトプロパティのネスト定義
		Private Class cls_text_string_multi_column_converter
			Inherits ArrayConverter
			'複数列の文字列を１列示す形式に変換する
			Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
				' Shows the first non-blank column and the count of the remaining non-blank ones.
				' Example: "A" tab "B" CRLF "C" becomes "A" plus the " (他{0}件)" text filled with
				' 2. Blank or non-string values show the "未設定" text.
				If destinationType Is GetType(System.String) Then
					Dim s As String = clsMessage.Text("未設定")
					If TypeOf value Is String AndAlso CStr(value).Trim.Length > 0 Then
						' CRLF is turned into a tab first, so rows and columns both count as
						' entries.
						Dim ss As String() = CStr(value).Replace(vbCrLf, vbTab).Split(CChar(vbTab))
						Dim col_count As Integer = 0
						For Each s1 As String In ss
							If s1.Trim.Length > 0 Then
								If col_count = 0 Then s = s1
								col_count += 1
							End If
						Next
						If col_count > 1 Then s &= (String.Format(clsMessage.Text(" (他{0}件)"), col_count - 1))
					End If
					Return s
				End If
				Return MyBase.ConvertTo(context, culture, value, destinationType) ' not converting cls to anything else
			End Function
		End Class
		Private Class cls_grid_imagelist_converter
			Inherits StringConverter
			Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
				Return True
			End Function
			Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
				' The file type comes from the property's PropertyFileExtentionAttribute and stays
				' Undef when the attribute is absent.
				Dim att_filter As PropertyFileExtentionAttribute = CType(context.PropertyDescriptor.Attributes(GetType(PropertyFileExtentionAttribute)), PropertyFileExtentionAttribute)
				Dim file_type As clsFileName.enFileType = clsFileName.enFileType.Undef
				If att_filter IsNot Nothing Then file_type = att_filter.PropertyFileExtention

				Dim obj As clsLayoutField = CType(context.Instance, clsLayoutField)
				If obj IsNot Nothing Then
					' Lists the base names of files of that type in the parent label's directory.
					' GetStandardValuesExclusive returns False, so values outside the list can
					' still be typed.
					Dim s1_file_path As String = obj.ParentLabel.LabelDirectory
					Return New StandardValuesCollection(clsFileName.GetFileBaseNames(file_type, s1_file_path))
				Else
					Return Nothing
				End If
			End Function
			Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
				Return False
			End Function
		End Class
		Private Class cls_grid_grouplist_converter
			Inherits StringConverter
			Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
				Return True
			End Function
			Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
				' Offers the group names of the field's grid image list. It returns Nothing when
				' the list or its group image is missing.
				Dim imgl As clsImageList = CType(context.Instance, clsLayoutField).mgrid_image_list
				If imgl IsNot Nothing Then
					Dim gimg As clsGroupImage = imgl.GroupImage
					If gimg IsNot Nothing Then
						Return New StandardValuesCollection(gimg.GroupNames)
					End If
				End If
				Return Nothing
			End Function
			Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
				Return False
			End Function
		End Class
		Private Class cls_block_grouplist_converter
			Inherits StringConverter
			Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
				Return True
			End Function
			Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
				Dim obj As clsLayoutField = CType(context.Instance, clsLayoutField)
				If obj IsNot Nothing Then
					' Offers the field's FolderGroups as the dropdown values.
					Return New StandardValuesCollection(obj.FolderGroups)
				Else
					Return Nothing
				End If
			End Function
			Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
				Return False
			End Function
		End Class
		Private Class cls_block_namelist_converter
			Inherits StringConverter
			Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
				Return True
			End Function
			Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
				Dim att_filter As PropertyFileExtentionAttribute = CType(context.PropertyDescriptor.Attributes(GetType(PropertyFileExtentionAttribute)), PropertyFileExtentionAttribute)
				Dim file_type As clsFileName.enFileType = clsFileName.enFileType.Undef
				If att_filter IsNot Nothing Then file_type = att_filter.PropertyFileExtention

				Dim obj As clsLayoutField = CType(context.Instance, clsLayoutField)
				If obj IsNot Nothing Then
					Dim s As String = obj.ParentLabel.LabelDirectory
					' With a block group name set, files are listed from that subfolder of the
					' label directory instead of the directory itself.
					If obj.BlockGroupName.Length > 0 Then s = System.IO.Path.Combine(s, obj.BlockGroupName)
					Return New StandardValuesCollection(clsFileName.GetFileBaseNames(file_type, s))
				Else
					Return Nothing
				End If
			End Function
			Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
				Return False
			End Function
		End Class
		Private Class cls_text_tabformat_converter
			Inherits ArrayConverter
			'項目数を示す形式に変換する
			Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
				If destinationType Is GetType(System.String) Then
					' Shows a count of the configured formats when the value is a clsLayoutFormat
					' array, otherwise the "未設定" text.
					Return If(TypeOf value Is clsLayoutFormat(), String.Format(clsMessage.Text("設定 {0} 件"), CType(value, clsLayoutFormat()).Length), clsMessage.Text("未設定"))
				End If
				Return MyBase.ConvertTo(context, culture, value, destinationType) ' not converting cls to anything else
			End Function
		End Class
		Private Class cls_table_list_converter
			Inherits StringConverter
			Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
				Return True
			End Function
			Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
				With CType(context.Instance, clsLayoutField)
					Dim asl As String() = New String() {}
					' One converter serves several properties: the property name picks the sheet
					' list, the key list, or, for any other name, the column list.
					Select Case context.PropertyDescriptor.Name
						Case "MasterTableSheet" : asl = .MasterTableSheets
						Case "MasterTableKey" : asl = .MasterTableKeyList()
						Case Else : asl = .MasterTableColumns
					End Select
					Return New StandardValuesCollection(asl)
				End With
			End Function
			Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
				Return False
			End Function
		End Class
		Private Class cls_numbering_list_converter
			Inherits StringConverter
			Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
				Return True
			End Function
			Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
				With CType(context.Instance, clsLayoutField)
					' Offers the numbering names defined on the parent label.
					Return New StandardValuesCollection(.ParentLabel.NumberingNames.ToArray)
				End With
			End Function
			Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
				Return False
			End Function
		End Class

		''' <summary>
		''' The named values are distinct bits, so they can be combined with Or. Text is an alias
		''' for Field and shares its bit.
		''' </summary>
		Public Enum enDrawFlag As UInteger
			Zero = 0
			Field = 1
			FieldBuffer = 2
			FieldNoBuffer = 4
			[Text] = Field
			ActualRect = 8
			AntiAlias = &H10
			Draw = &H20
			Escape = &H40
			Grid = &H80
			MeasureString = &H100
			PrintEnable = &H1000
			Printing = &H2000
			NoHandle = &H10000
			NoAlternate = &H20000
			NoClear = &H40000
			NoResetTransform = &H80000
			DrawCommentText = &H100000
		End Enum

		''' <summary>
		''' Selects which corner is taken as the drawing origin.
		''' </summary>
		Public Enum enDrawOrgin As Integer
			orgLeftBottom = 0
			orgLeftTop = 1
		End Enum

		''' <summary>
		''' EnumDisplayNameConverter shows the EnumDisplayName text in the property grid, while the
		''' numeric values below are what the field holds.
		''' </summary>
		<TypeConverter(GetType(EnumDisplayNameConverter))>
		Public Enum enFieldBarcode2of5Type As Integer
			<EnumDisplayName("インダストリアル")> Industrial = 49
			<EnumDisplayName("マトリクス")> Matrix = 50
			<EnumDisplayName("インターリーブ")> Interleaved = 51
		End Enum

		<TypeConverter(GetType(EnumDisplayNameConverter))>
		Public Enum enFieldBarcodeCheckPattern As Integer
			<EnumDisplayName("モジュラス16")> Md16 = 1
			<EnumDisplayName("モジュラス10/ウエイト2")> Md10W2 = 2
			<EnumDisplayName("モジュラス10/ウエイト3")> Md10W3 = 3
			<EnumDisplayName("モジュラス11")> Md11 = 4
			<EnumDisplayName("加重モジュラス11")> Md11W = 5
			<EnumDisplayName("7チェックDR")> DR7 = 6
			<EnumDisplayName("ルーンズ")> Rz = 7
		End Enum

		<TypeConverter(GetType(EnumDisplayNameConverter))>
		Public Enum enFieldBarcodeCmmSubtype3 As Integer
			<EnumDisplayName("イメージ出力")> Image = 0
			<EnumDisplayName("密度1")> Type1 = 1
			<EnumDisplayName("密度2")> Type2 = 2
			<EnumDisplayName("密度3")> Type3 = 3
			<EnumDisplayName("密度4")> Type4 = 4
			<EnumDisplayName("密度5")> Type5 = 5
			<EnumDisplayName("密度6")> Type6 = 6
			<EnumDisplayName("密度7")> Type7 = 7
			<EnumDisplayName("密度8")> Type8 = 8
			<EnumDisplayName("密度9")> Type9 = 9
		End Enum

		<TypeConverter(GetType(EnumDisplayNameConverter))>
		Public Enum enFieldBarcodeCodeSets As Integer
			<EnumDisplayName("自動")> CodeSetAuto = 0
			<EnumDisplayName("コードセットＡ")> CodeSetA = 1
			<EnumDisplayName("コードセットＢ")> CodeSetB = 2
			<EnumDisplayName("コードセットＣ")> CodeSetC = 3
		End Enum

		<TypeConverter(GetType(EnumDisplayNameConverter))>
		Public Enum enFieldBarcodeDataBarType As Integer
			<EnumDisplayName("DataBar")> DataBar = 84
			<EnumDisplayName("Stacked")> DataBarStacked = 85
			<EnumDisplayName("Stacked Omni")> DataBarStackedOmni = 86
			<EnumDisplayName("Limited")> DataBarLimited = 87
			<EnumDisplayName("Expanded")> DataBarExpanded = 88
			<EnumDisplayName("Expanded Stacked")> DataBarExpandedStacked = 89
		End Enum

		<TypeConverter(GetType(EnumDisplayNameConverter))>
		Public Enum enFieldBarcodeDataMatrixValueType As Integer
			<EnumDisplayName("英数字")> AlphaNumeric = 0
			<EnumDisplayName("数字")> Numeric = 2
			<EnumDisplayName("バイナリ")> Binary = 3
		End Enum

		<TypeConverter(GetType(EnumDisplayNameConverter))>
		Public Enum enFieldBarcodeJanSize As Integer
			<EnumDisplayName("自動")> Auto = 0
			<EnumDisplayName("1.0")> Normal = 1
			<EnumDisplayName("0.8")> Reduction = 2
		End Enum

		<TypeConverter(GetType(EnumDisplayNameConverter))>
		Public Enum enFieldBarcodePdfModel As Integer
			<EnumDisplayName("標準")> PDFDefault = 0
			<EnumDisplayName("簡易")> PDFEasy = 1
		End Enum

		<TypeConverter(GetType(EnumDisplayNameConverter))>
		Public Enum enFieldBarcodeQrConnect As Integer
			<EnumDisplayName("連結しない")> NotConn = 0
			<EnumDisplayName("自動連結")> AutoConn = 1
			<EnumDisplayName("分割")> ManualConn = 2
		End Enum

		<TypeConverter(GetType(EnumDisplayNameConverter))>
		Public Enum enFieldBarcodeQrLevel As Integer
			<EnumDisplayName("レベルＬ")> QRLevelL = 1
			<EnumDisplayName("レベルＭ")> QRLevelM = 2
			<EnumDisplayName("レベルＱ")> QRLevelQ = 3
			<EnumDisplayName("レベルＨ")> QRLevelH = 4
		End Enum

		<TypeConverter(GetType(EnumDisplayNameConverter))>
		Public Enum enFieldBarcodeQrMask As Integer
			<EnumDisplayName("自動")> AutoMask = 0
			<EnumDisplayName("マスク000")> QRMask000 = 1
			<EnumDisplayName("マスク001")> QRMask001 = 2
			<EnumDisplayName("マスク010")> QRMask010 = 3
			<EnumDisplayName("マスク011")> QRMask011 = 4
			<EnumDisplayName("マスク100")> QRMask100 = 5
			<EnumDisplayName("マスク101")> QRMask101 = 6
			<EnumDisplayName("マスク110")> QRMask110 = 7
			<EnumDisplayName("マスク111")> QRMask111 = 8
		End Enum

		<TypeConverter(GetType(EnumDisplayNameConverter))>
		Public Enum enFieldBarcodeQrModel As Integer
			<EnumDisplayName("モデル１")> QRModel1 = 1
			<EnumDisplayName("モデル２")> QRModel2 = 2
		End Enum
	End Class

End Namespace
