' Extends the C1FlexGrid grid with its own selection model, drag-out of the selection and drop-in
' of text or layout fields. Clicks go through select_range, which toggles 0/1 flags in
' mselect_flag and paints cells with either the selected style or the normal cell style. In range
' modes it keeps one CellRange in mselect_range instead. SelectionObject turns the flags or range
' into a drag payload, and OnMouseMove starts the drag once the pointer leaves the system drag
' box. OnDragEnter decides whether a drop is allowed, and OnDragDrop either appends layout field
' rows or writes tab-separated text into cells. SelectionClear must run before flags are read,
' because it is what sizes the flag array for the current mode.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports C1.Win.C1FlexGrid
Namespace Luna
Public Class ctlFlexGrid
	Inherits C1.Win.C1FlexGrid.C1FlexGrid

	''' <summary>
	''' Builds the select-all and unselect-all context menu, then creates the two named styles. Both
	''' styles must exist before make_cell_style runs, because it reads the font from mcell_style
	''' and writes into mselect_style.
	''' </summary>
	Public Sub New()
		Dim ctxMenu As New System.Windows.Forms.ContextMenuStrip
		Dim mnuSelectAll As New System.Windows.Forms.ToolStripMenuItem
		Dim mnuUnSelectAll As New System.Windows.Forms.ToolStripMenuItem
		mnuSelectAll.Text = clsMessage.Text("全ての項目を選択")
		AddHandler mnuSelectAll.Click, AddressOf mnuSelectAll_Click
		mnuUnSelectAll.Text = clsMessage.Text("全ての選択を解除")
		AddHandler mnuUnSelectAll.Click, AddressOf mnuUnSelectAll_Click
		AddHandler ctxMenu.Opening, AddressOf ctxMenu_Opening
		ctxMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {mnuSelectAll, mnuUnSelectAll})
		ctxMenu.Name = "ctxMenu"
		Me.ContextMenuStrip = ctxMenu
		mcell_style = Me.Styles.Add("CELL", Me.Styles.Normal)
		mselect_style = Me.Styles.Add("SELECT", Me.Styles.Normal)
		make_cell_style()
	End Sub

#Region "選択"
	''' <summary>
	''' Only the Free modes keep per-cell flags. No keeps nothing, and the Range modes keep a single
	''' rectangle in mselect_range.
	''' </summary>
	Public Enum enSelectionType
		No
		FreeColumn
		FreeRow
		FreeCell
		RangeColumn
		RangeRow
		RangeRowCol
	End Enum
	''' <summary>
	''' Setting SelectionType does not rebuild the flag array. SelectionClear is what sizes the
	''' array for the mode.
	''' </summary>
	Private mselect_type As enSelectionType = enSelectionType.FreeRow
	<Category("ACS拡張")>
	<Description("選択方法")>
	Public Property SelectionType() As enSelectionType
		Get
			Return mselect_type
		End Get
		Set(ByVal value As enSelectionType)
			mselect_type = value
		End Set
	End Property

	''' <summary>
	''' Chooses what SelectionObject builds and what OnDragEnter and OnDragDrop accept.
	''' </summary>
	Private mselect_multi_table As clsMultiTable.enTableType = clsMultiTable.enTableType.tblNo
	<Description("マルチテーブル選択")>
	<Category("ACS拡張")>
	Public Property SelectiontMultiTable() As clsMultiTable.enTableType
		Get
			Return mselect_multi_table
		End Get
		Set(value As clsMultiTable.enTableType)
			mselect_multi_table = value
		End Set
	End Property

	''' <summary>
	''' In FreeRow text modes the first entry names the column to read. In RangeRowCol it lists the
	''' column names to copy.
	''' </summary>
	Private mselect_multi_items As String() = New String() {}
	<Description("マルチテーブルの項目指定")>
	<Category("ACS拡張")>
	Public Property SelectionMultiItems() As String()
		Get
			Return mselect_multi_items
		End Get
		Set(value As String())
			mselect_multi_items = value
		End Set
	End Property
	Private mselect_fg As Color = Color.DarkBlue
	<Category("ACS拡張")>
	<Description("選択時の前景色")>
	Public Property SelectionFG() As Color
		Get
			Return mselect_fg
		End Get
		Set(ByVal value As Color)
			' Each colour and font setter calls make_cell_style, so the selected style always
			' follows the current settings.
			mselect_fg = value
			make_cell_style()
		End Set
	End Property
	Private mselect_bg As Color = Color.SkyBlue

	<Description("選択時の背景色")>
	<Category("ACS拡張")>
	Public Property SelectionBG() As Color
		Get
			Return mselect_bg
		End Get
		Set(ByVal value As Color)
			mselect_bg = value
			make_cell_style()
		End Set
	End Property

	<Category("ACS拡張")>
	<Description("表示フォント")>
	Public Property GridFont As Font
		Get
			Return mcell_style.Font
		End Get
		Set(value As Font)
			' The font is stored on the normal cell style and then copied into the selected style.
			mcell_style.Font = value
			make_cell_style()
		End Set
	End Property

	''' <summary>
	''' Stores 1 for selected and 0 for not selected. Its shape depends on the mode: FreeColumn uses
	''' (0, column), FreeRow uses (row, 0) and FreeCell uses (row, column).
	''' </summary>
	Private mselect_flag As Byte(,)
	Private mselect_range As C1.Win.C1FlexGrid.CellRange
	Private mselect_style As C1.Win.C1FlexGrid.CellStyle = Nothing

	'選択の解除
	Public Sub SelectionClear()
		Dim r, c As Integer
		' The bounds are the fixed count plus the total count minus 1, so the array always reaches
		' past the last real index. For example, with 1 fixed row and 5 rows, the row bound is 5
		' and indexes 0 to 5 are valid.
		r = Me.Rows.Fixed + Me.Rows.Count - 1
		c = Me.Cols.Fixed + Me.Cols.Count - 1
		Select Case mselect_type
			' In No mode the array is left as it is, which can still be Nothing.
			Case enSelectionType.No
			Case enSelectionType.FreeColumn
				ReDim mselect_flag(0, c)
			Case enSelectionType.FreeRow
				ReDim mselect_flag(r, 0)
			Case enSelectionType.FreeCell
				ReDim mselect_flag(r, c)
			Case Else
				' Gives an empty array, which is not Nothing, so later Nothing checks do not
				' rebuild it.
				ReDim mselect_flag(-1, -1)
		End Select
		Dim rng As C1.Win.C1FlexGrid.CellRange
		With Me
			' Repaints every non-fixed cell with the normal style. This removes any highlight left
			' by select_range.
			rng = .GetCellRange(.Rows.Fixed, .Cols.Fixed, .Rows.Count - 1, .Cols.Count - 1)
		End With
		If rng.IsValid Then
			rng.Style = mcell_style
		End If
	End Sub
	'選択オブジェクト
	Public Function SelectionObject() As Object
		Dim _select As Object = Nothing
		Select Case mselect_type
			Case enSelectionType.No
			' Builds a two-line tab-separated block. The first line holds the header text from row
			' 0 and the second holds the values from row 1, each line ending in vbCr. For example,
			' selected columns 2 and 5 with headers "A" and blank give "A\tF5\r" followed by
			' "v2\tv5\r".
			Case enSelectionType.FreeColumn
				'選択項目取得
				Dim names As New System.Text.StringBuilder
				Dim vals As New System.Text.StringBuilder
				Dim fldname As String
				With Me
					For c = .Cols.Fixed To .Cols.Count - 1
						If mselect_flag(0, c) Then
							If names.Length > 0 Then
								names.Append(vbTab)
								vals.Append(vbTab)
							End If
							fldname = Convert.ToString(.GetData(0, c))
							If fldname.Trim.Length = 0 Then
								fldname = "F" & c.ToString
							End If
							names.Append(fldname)
							vals.Append(.GetData(1, c))
						End If
					Next
				End With
				If names.Length > 0 Then
					names.Append(vbCr)
					vals.Append(vbCr)
					' The block is returned wrapped in clsDragDropObject. When no column is
					' flagged, Nothing is returned and OnMouseMove starts no drag.
					_select = New clsDragDropObject(clsDragDropObject.enDdObject.CellWithName, names.ToString & vals.ToString)
				End If
			Case enSelectionType.FreeRow
				Select Case Me.SelectiontMultiTable
					Case clsMultiTable.enTableType.tblField
						With Me
							Dim lst_field As New List(Of clsLayoutField)
							Dim fld As clsLayoutField
							For r As Integer = .Rows.Fixed To .Rows.Count - 1
								If mselect_flag(r, 0) Then
									' Reads the object held in the column named after the
									' clsLayoutField type. Rows whose cell does not hold that type
									' are skipped.
									fld = TryCast(Me(r, .Cols(GetType(Luna.clsLayoutField).Name).Index), clsLayoutField)
									If fld IsNot Nothing Then
										lst_field.Add(fld)
									End If
								End If
							Next
							If lst_field.Count > 0 Then
								_select = lst_field
							End If
						End With
					Case clsMultiTable.enTableType.tblText, _
					 clsMultiTable.enTableType.tblCare, _
					 clsMultiTable.enTableType.tblWord
						Dim txt As New System.Text.StringBuilder
						Dim str As String
						'すべてテキストを追加
						With Me
							For r As Integer = .Rows.Fixed To .Rows.Count - 1
								If mselect_flag(r, 0) Then
									' Non-string cells are skipped, and the remaining strings are
									' joined with CRLF.
									str = TryCast(Me(r, .Cols(mselect_multi_items(0)).Index), String)
									If str IsNot Nothing Then
										If txt.Length > 0 Then
											txt.Append(vbCrLf)
										End If
										txt.Append(str)
									End If
								End If
							Next
						End With
						If txt.Length > 0 Then
							_select = txt.ToString
						End If
					Case Else
						'1行選択
				End Select
			Case enSelectionType.FreeCell
			Case enSelectionType.RangeColumn
			Case enSelectionType.RangeRow
			Case enSelectionType.RangeRowCol
				' Reads the rectangle stored by select_range. Only columns whose Name appears in
				' SelectionMultiItems are copied, with tabs between cells and CRLF between rows.
				Select Case Me.SelectiontMultiTable
					Case clsMultiTable.enTableType.tblQuality, _
							clsMultiTable.enTableType.tblSize
						Dim txt As New System.Text.StringBuilder '選択したセルの文字列をタブ区切りの変数に格納します
						For r As Integer = mselect_range.r1 To mselect_range.r2
							For c As Integer = mselect_range.c1 To mselect_range.c2
								If mselect_multi_items.Contains(Me.Cols.Item(c).Name) Then
									Dim str As String = Convert.ToString(Me.Item(r, c))
									If c > mselect_range.c1 Then
										txt.Append(vbTab)
									End If
									txt.Append(str)
								End If
							Next
							If r < mselect_range.r2 Then
								txt.Append(vbCrLf)
							End If
						Next
						_select = txt.ToString
				End Select
		End Select
		Return _select
	End Function
	''' <summary>
	''' Counts only in FreeColumn mode. Every other mode returns 0.
	''' </summary>
	Public Function SelectionCount() As Integer
		Dim cnt As Integer = 0
		With Me
			Select Case mselect_type
				Case enSelectionType.No
				Case enSelectionType.FreeColumn
					For c As Integer = .Cols.Fixed To .Cols.Count - 1
						If mselect_flag(0, c) Then
							cnt += 1
						End If
					Next
				Case enSelectionType.FreeRow
				Case enSelectionType.FreeCell
			End Select
		End With
		Return cnt
	End Function

	Private mcell_style As C1.Win.C1FlexGrid.CellStyle = Nothing
	''' <summary>
	''' Copies the selection colours and the normal font into the selected style.
	''' </summary>
	Private Sub make_cell_style()
		With mselect_style
			.ForeColor = mselect_fg
			.BackColor = mselect_bg
			.Font = mcell_style.Font
		End With
	End Sub

	''' <summary>
	''' Only tblField returns a value here, the clsLayoutField in that row. Every other table type
	''' returns Nothing.
	''' </summary>
	Private Function get_cell_data(ByVal r As Integer, ByVal c As Integer) As Object
		Dim val As Object = Nothing
		Select Case mselect_multi_table
			Case clsMultiTable.enTableType.tblField
				val = TryCast(Me(r, Me.Cols(GetType(Luna.clsLayoutField).Name).Index), clsLayoutField)
			Case clsMultiTable.enTableType.tblQuality, clsMultiTable.enTableType.tblSize
			Case clsMultiTable.enTableType.tblText, _
				clsMultiTable.enTableType.tblCare, clsMultiTable.enTableType.tblWord
			Case clsMultiTable.enTableType.tblNo
		End Select
		Return val
	End Function
#End Region
#Region "見出し"

#End Region

#Region "コントール制御"
	Private mdrop_own As Boolean = False
	<Category("ACS拡張")>
	<Description("自身へのドロップ許可")>
	Public Property DropOwnEnable() As Boolean
		Get
			Return mdrop_own
		End Get
		Set(ByVal value As Boolean)
			mdrop_own = value
		End Set
	End Property

	''' <summary>
	''' Cancels the menu when there are no data rows.
	''' </summary>
	Private Sub ctxMenu_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
		With Me
			If .Rows.Count <= .Rows.Fixed OrElse .Cols.Count < .Cols.Fixed Then
				e.Cancel = True
			End If
		End With
	End Sub
	Private Sub mnuSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		Dim r As C1.Win.C1FlexGrid.CellRange
		With Me
			r = New C1.Win.C1FlexGrid.CellRange
			r.r1 = .Rows.Fixed
			r.r2 = .Rows.Count - 1
			r.c1 = .Cols.Fixed
			r.c2 = .Cols.Count - 1
		End With
		' The row and column arguments are ignored when usesel is True. Passing sel 1 marks every
		' data cell as selected in the current mode.
		select_range(0, 0, r, True, 1)
	End Sub
	Private Sub mnuUnSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		SelectionClear()
	End Sub

	Private mouse_down_fixed As Boolean = False
	Protected Overrides Sub OnMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs)
		' The base handler runs first, so Me.Selection already reflects this click when it is read
		' below.
		MyBase.OnMouseClick(e)
		If mouse_down_fixed Then
			mouse_down_fixed = False
			Return
		End If
		If e.Button = Windows.Forms.MouseButtons.Left Then
			Dim rng As C1.Win.C1FlexGrid.CellRange = Me.Selection
			With Me
				Dim ht As C1.Win.C1FlexGrid.HitTestInfo = .HitTest(e.X, e.Y)
				Dim rm As Integer = ht.Row
				Dim cm As Integer = ht.Column
				' Clicks on fixed headers do not change the selection.
				If rm >= .Rows.Fixed AndAlso cm >= .Cols.Fixed Then
					' Passes the grid's current Selection as the range to flag, and passes the
					' clicked cell to decide whether the range is turned on or off.
					select_range(rm, cm, rng)
				End If
			End With
		End If
	End Sub

	Dim drag_start_position As Point = Point.Empty
	Dim drag_start_rectangle As Rectangle = Rectangle.Empty
	Dim drag_object As Object = Nothing
	Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
		If drag_start_position.IsEmpty = False Then
			' A drag starts only after a left press has stored a start point and the pointer has
			' left the drag box around it. Clearing the box first makes sure each press starts at
			' most one DoDragDrop.
			If drag_start_rectangle.IsEmpty = False AndAlso drag_start_rectangle.Contains(e.Location) = False Then
				If drag_start_rectangle.IsEmpty = False Then
					drag_start_rectangle = Rectangle.Empty
					' The payload is kept in drag_object so OnDragDrop can spot a drop of the
					' grid's own data back onto itself.
					drag_object = SelectionObject()
					If drag_object IsNot Nothing Then
						Dim eff As DragDropEffects = Me.DoDragDrop(drag_object, DragDropEffects.Copy)
						If eff <> DragDropEffects.None Then
							' Because SelectionCount counts only in FreeColumn mode, the selection
							' is cleared after a successful copy only when exactly one column is
							' flagged.
							If SelectionCount() = 1 Then
								SelectionClear()
							End If
						End If
					End If
				End If
			End If
		End If
		MyBase.OnMouseMove(e)
	End Sub
	Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
		MyBase.OnMouseDown(e)
		' The flag array is indexed on the first click and on drag start, so it must exist before
		' either.
		If mselect_flag Is Nothing Then SelectionClear() ' 最初のクリック・ドラッグ前に選択配列を作る
		If e.Button <> MouseButtons.Left Then Return
		drag_start_position = e.Location
		' The box is centred on the press point and sized by the system drag size. OnMouseMove
		' treats leaving it as the start of a drag.
		drag_start_rectangle = New Rectangle(e.X - SystemInformation.DragSize.Width \ 2, e.Y - SystemInformation.DragSize.Height \ 2, SystemInformation.DragSize.Width, SystemInformation.DragSize.Height)
	End Sub

	Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
		MyBase.OnMouseUp(e)
		' Clearing the start point stops OnMouseMove from starting a drag until the next left
		' press.
		drag_start_position = Point.Empty
		mouse_down_fixed = False
	End Sub

	Private Sub select_range(ByVal rm As Integer, ByVal cm As Integer, ByVal rng As C1.Win.C1FlexGrid.CellRange, Optional ByVal usesel As Boolean = False, Optional ByVal sel As Byte = 0)
		Dim rng_hit As C1.Win.C1FlexGrid.CellRange
		With Me
			' Resets the flags when the array is Nothing, or when it is row-based and the grid has
			' grown to reach its row bound. For example, with 1 fixed row and 5 rows the bound is
			' 5. After one AddItem there are 6 rows, 6 - 1 = 5 is at least 5, so all flags and
			' highlights are cleared.
			If mselect_flag Is Nothing OrElse (mselect_flag.GetUpperBound(0) > 0 AndAlso .Rows.Count - .Rows.Fixed >= mselect_flag.GetUpperBound(0)) Then
				SelectionClear()
			End If
		End With
		Dim f As Byte = 0
		Select Case mselect_type
			Case enSelectionType.No
			Case enSelectionType.FreeColumn
				' Paints every data row of the selected columns, not just the clicked cells.
				rng_hit = Me.GetCellRange(Me.Rows.Fixed, rng.c1, Me.Rows.Count - 1, rng.c2)
				If usesel Then
					f = sel
				Else
					' Xor 1 flips the clicked cell's flag between 0 and 1. The new value is then
					' applied to the whole range, so a mixed range takes on the reverse of the
					' clicked cell's state.
					f = mselect_flag(0, cm) Xor 1
				End If
				If f Then
					rng_hit.Style = mselect_style
				Else
					rng_hit.Style = mcell_style
				End If

				For c As Integer = rng.c1 To rng.c2
					mselect_flag(0, c) = f
				Next
			Case enSelectionType.FreeRow
				' Paints every data column of the selected rows.
				rng_hit = Me.GetCellRange(rng.r1, Me.Cols.Fixed, rng.r2, Me.Cols.Count - 1)
				If usesel Then
					f = sel
				Else
					f = mselect_flag(rm, 0) Xor 1
				End If
				If f Then
					rng_hit.Style = mselect_style
				Else
					rng_hit.Style = mcell_style
				End If

				For r As Integer = rng.r1 To rng.r2
					mselect_flag(r, 0) = f
				Next
			Case enSelectionType.FreeCell
				rng_hit = Me.GetCellRange(rng.r1, rng.c1, rng.r2, rng.c2)
				If usesel Then
					f = sel
				Else
					f = mselect_flag(rm, cm) Xor 1
				End If
				If f Then
					rng_hit.Style = mselect_style
				Else
					rng_hit.Style = mcell_style
				End If

				For r As Integer = rng.r1 To rng.r2
					For c As Integer = rng.c1 To rng.c2
						mselect_flag(r, c) = f
					Next
				Next
			Case Else
				' Range modes keep only the latest rectangle. The old highlight is cleared, then
				' the new range is stored and painted.
				SelectionClear()
				mselect_range = Me.GetCellRange(rng.r1, rng.c1, rng.r2, rng.c2)
				mselect_range.Style = mselect_style
		End Select
	End Sub
#End Region

#Region "Drop"
	''' <summary>
	''' Raised only when the drop is allowed. Effect is set to Copy after it fires, which replaces
	''' any Effect value a handler sets.
	''' </summary>
	Public Event GridDragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
	Private allow_drop As Boolean = False
	Protected Overrides Sub OnDragEnter(ByVal e As System.Windows.Forms.DragEventArgs)
		MyBase.OnDragEnter(e)
		' tblField grids accept only a list of layout fields. Other grids also accept Unicode
		' text, including converted formats.
		Select Case mselect_multi_table
			Case clsMultiTable.enTableType.tblField
				allow_drop = e.Data.GetDataPresent(GetType(List(Of Luna.clsLayoutField)))
			Case Else
				With Me
					.allow_drop = (e.Data.GetDataPresent(DataFormats.UnicodeText, True) OrElse _
										   e.Data.GetDataPresent(GetType(List(Of Luna.clsLayoutField))))
				End With
		End Select
		If allow_drop Then
			RaiseEvent GridDragEnter(Me, e)
			e.Effect = DragDropEffects.Copy
		Else
			e.Effect = DragDropEffects.None
		End If

	End Sub
	Protected Overrides Sub OnDragOver(ByVal e As System.Windows.Forms.DragEventArgs)
		MyBase.OnDragOver(e)
	End Sub
	Protected Overrides Sub OnDragLeave(ByVal e As System.EventArgs)
		MyBase.OnDragLeave(e)
		' allow_drop is set only in OnDragEnter and is reset on leave and on drop, so a drop is
		' processed only after an accepted enter.
		allow_drop = False
	End Sub

	Protected Overrides Sub OnDragDrop(ByVal e As System.Windows.Forms.DragEventArgs)
		MyBase.OnDragDrop(e)
		If allow_drop = False Then
			Return
		End If
		allow_drop = False

		Dim send_text As String
		Select Case mselect_multi_table
			Case clsMultiTable.enTableType.tblField
				If e.Data.GetDataPresent(GetType(List(Of Luna.clsLayoutField))) Then
					Dim lst_field As List(Of Luna.clsLayoutField) = DirectCast(e.Data.GetData(GetType(List(Of Luna.clsLayoutField))), List(Of Luna.clsLayoutField))
					' When the dropped list is the same object this grid started dragging, the
					' drop is refused unless DropOwnEnable is set and the user confirms.
					If drag_object IsNot Nothing AndAlso drag_object.Equals(lst_field) Then
						If mdrop_own = False Then
							Return
						End If
						If MsgBox(clsMessage.Text("ドロップした内容を複製しますか"), MsgBoxStyle.Information Or MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
							Return
						End If
					End If
					With Me
						Dim c, row As Integer
						c = .Rows.Count - 1
						Dim row_base As C1.Win.C1FlexGrid.Row
						Dim fld_new As clsLayoutField
						Try
							For Each fld In lst_field
								' Each field becomes a new last row showing its name, type display
								' name and value. A Text field shows its matrix text joined with
								' "\n", falling back to ValueString when that is Nothing.
								.AddItem("")
								row = .Rows.Count - 1
								row_base = .Rows(row)
								Dim tmpfld As clsLayoutField = fld
								row_base("Name") = tmpfld.Name
								row_base("Type") = EnumDisplayNameAttribute.GetDisplayName(GetType(clsLayoutField.enFieldType), tmpfld.Type)
								Dim val As String
								If tmpfld.Type = clsLayoutField.enFieldType.Text Then
									val = tmpfld.TextMatrixString("\n")
									If val Is Nothing Then
										val = tmpfld.ValueString
									End If
								Else
									val = tmpfld.ValueString
								End If
								row_base("Value") = val
								tmpfld = Nothing
								' The row stores a duplicate moved to the origin that keeps the
								' source's outer size, so the grid never holds the dragged field
								' objects themselves.
								fld_new = fld.Duplicate
								fld_new.Location = PointF.Empty
								fld_new.AreaOutsideMM = New RectangleF(fld_new.Location, fld.AreaOutsideMM.Size)
								row_base(GetType(clsLayoutField).Name) = fld_new
								.AutoSizeRow(row)
								.Rows(.Rows.Count - 1).Visible = True
							Next
						Catch ex As Exception

						End Try
						' Fits column widths from Name through Value over all rows.
						.AutoSizeCols(0, _
									  .Cols("Name").Index, .Rows.Count - 1, _
									  .Cols("Value").Index, 0)
					End With
				End If
			Case Else
				send_text = ""
				Dim lst_field As List(Of Luna.clsLayoutField)
				' RTF is checked first and turned into plain text through a temporary RichTextBox.
				' A field list contributes only its first field's ToString.
				If e.Data.GetDataPresent(DataFormats.Rtf) Then
					Using rtb As New System.Windows.Forms.RichTextBox
						rtb.Select(1, 0)
						rtb.SelectedRtf = CStr(e.Data.GetData(DataFormats.Rtf))
						send_text = rtb.Text
					End Using
				ElseIf e.Data.GetDataPresent(DataFormats.UnicodeText, True) Then
					send_text = CStr(e.Data.GetData(DataFormats.UnicodeText, True))
				ElseIf e.Data.GetDataPresent(GetType(List(Of Luna.clsLayoutField))) Then
					lst_field = DirectCast(e.Data.GetData(GetType(List(Of Luna.clsLayoutField))), List(Of Luna.clsLayoutField))
					send_text = lst_field(0).ToString
				Else
					Return
				End If
				With Me
					' Drop coordinates arrive in screen space and are converted to client
					' coordinates before the hit test.
					Dim pt As System.Drawing.Point = .PointToClient(New System.Drawing.Point(e.X, e.Y))
					Dim ht As C1.Win.C1FlexGrid.HitTestInfo = .HitTest(pt)
					Dim r As Integer = ht.Row
					Dim c As Integer = ht.Column
					'固定行・列には貼り付けない
					If Me.IsCellFixed(r, c) Then
						Return
					End If
					' Tab-separated parts fill cells to the right of the drop cell and stop at the
					' last column. For example, "a\tb\tc" dropped on column 4 of a 6-column grid
					' fills columns 4 and 5, and "c" is discarded.
					Dim texts As String() = send_text.Split(vbTab)
					' Dropping on the last row first appends a blank row.
					If r >= .Rows.Count - 1 Then
						.AddItem("")
					End If
					Dim n As Integer = 0 '項目番号
					For Each t In texts
						If c + n >= .Cols.Count Then
							Exit For
						End If
						Me(r, c + n) = texts(n)
						n = n + 1
					Next
					.AutoSizeCols(0, .Cols.Fixed, .Rows.Count - 1, .Cols.Count - 1)
				End With
		End Select

	End Sub
#End Region

End Class
End Namespace
