' Provides a font-picker combo box and a tool strip item that hosts it. The combo fills its items
' from a font list that is loaded once and shared by all instances. It draws each entry itself,
' with an OpenType or TrueType icon taken from embedded resources on first draw. SelectFont holds
' the name committed from the list or assigned in code. ToolStripFontDropDown wraps a new combo,
' passes SelectFont through to it and re-raises its SelectionChangeCommitted event.
Imports System.Windows.Forms
Imports System.Windows.Forms.Design
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Namespace Luna
Public Class ctlFontCombo
	Inherits System.Windows.Forms.ComboBox
	''' <summary>
	''' These fields are Shared, so every combo in the process reuses one font list and one pair of
	''' icons.
	''' </summary>
	Private Shared font_list As List(Of clsFont.clsFontInfo) = Nothing
	Private Shared img_opentype As Image = Nothing
	Private Shared img_truetype As Image = Nothing
	Sub New()
		MyBase.New()
		If Me.DesignMode Then
			Return
		End If
		' The DropDown style lets the user type a name, and OwnerDrawFixed sends every item
		' through draw_font_list.
		Me.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
		Me.DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed
		If font_list Is Nothing Then
			font_list = clsFont.GetFontList
		End If

		Me.Items.AddRange(font_list.ToArray)
		AddHandler Me.DrawItem, AddressOf draw_font_list
		AddHandler Me.SelectionChangeCommitted, AddressOf selection_change_committed
	End Sub

	Private m_font As String = ""
	Private m_text As String = ""
	''' <summary>
	''' Only a committed list choice updates m_font. Text typed into the edit box does not change
	''' SelectFont.
	''' </summary>
	Private Sub selection_change_committed(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim cmb As ctlFontCombo = CType(sender, ctlFontCombo)
		m_font = cmb.SelectedItem.ToString
	End Sub
	<Category("acs拡張")> _
	<Description("フォントの選択")> _
	Public Property SelectFont() As String
		Get
			Return m_font
		End Get
		Set(ByVal value As String)
			' Also writes the value into the edit text, so the box shows the assigned name even
			' when it matches no item.
			m_font = value
			Me.Text = m_font
		End Set
	End Property

	Private Sub draw_font_list(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs)
		e.DrawBackground()

		' Index -1 happens when there is no item to draw, so only the background is painted.
		If e.Index = -1 Then
			Return
		End If
		If img_opentype Is Nothing Then
			Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
			img_opentype = Image.FromStream(asm.GetManifestResourceStream(asm.GetName.Name & ".OpenType.bmp"))
			img_truetype = Image.FromStream(asm.GetManifestResourceStream(asm.GetName.Name & ".TrueType.bmp"))
		End If
		Dim cmb As ComboBox = CType(sender, ComboBox)
		Dim fi As clsFont.clsFontInfo = CType(cmb.Items(e.Index), clsFont.clsFontInfo)
		Dim rc As Rectangle = e.Bounds
		Dim g As Graphics = e.Graphics
		Dim s1 As New System.Drawing.SolidBrush(e.ForeColor)
		Dim s2 As New System.Drawing.SolidBrush(e.BackColor)
		rc.Inflate(-1, -1)
		With g
			Dim w As Integer = 0
			' Icons are drawn only in the drop-down list, not in the edit portion.
			If (e.State And DrawItemState.ComboBoxEdit) = 0 Then
				If fi.IsOpenType Then
					.DrawImage(img_opentype, Luna.clsLayoutFormat.RectangleAlign(rc, img_opentype.Size, clsLayoutFormat.enAlignment.LeftCenter))
				ElseIf fi.IsTrueType Then
					.DrawImage(img_truetype, Luna.clsLayoutFormat.RectangleAlign(rc, img_truetype.Size, clsLayoutFormat.enAlignment.LeftCenter))
				End If
				' The text is shifted by the icon width whether or not an icon was drawn, so names
				' stay aligned.
				w = img_truetype.Size.Width + 2
			End If
			.DrawString(fi.ToString, e.Font, s1, rc.X + w, rc.Y)
		End With
		s1.Dispose()
		s2.Dispose()
		e.DrawFocusRectangle()
	End Sub
End Class
<ToolStripItemDesignerAvailability(ToolStripItemDesignerAvailability.ToolStrip)> _
Public Class ToolStripFontDropDown
	Inherits ToolStripControlHost

	Public Sub New()
		MyBase.New(CreateControlInstance)
		With DirectCast(Me.Control, ctlFontCombo)
			AddHandler .SelectionChangeCommitted, AddressOf selection_change_committed
		End With
	End Sub
	''' <summary>
	''' Shared so it can be called in the MyBase.New argument before the instance exists.
	''' </summary>
	Private Shared Function CreateControlInstance() As Control
		Return New ctlFontCombo
	End Function

	<Category("acs拡張")> _
	<Description("フォントの選択")> _
	Public Property SelectFont() As String
		Get
			Return DirectCast(Me.Control, ctlFontCombo).SelectFont
		End Get
		Set(ByVal value As String)
			DirectCast(Me.Control, ctlFontCombo).SelectFont = value
		End Set
	End Property

	Public Event SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
	''' <summary>
	''' Re-raises the hosted combo's event, passing the combo rather than this tool strip item as
	''' sender.
	''' </summary>
	Private Sub selection_change_committed(ByVal sender As Object, ByVal e As System.EventArgs)
		RaiseEvent SelectionChangeCommitted(sender, e)
	End Sub
End Class
End Namespace
