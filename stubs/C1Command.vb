' Stand-in for C1.Win.C1Command (C1DockingTab, C1DockingTabPage): a tab control whose pages are
' child panels, one visible at a time, with simple tab captions drawn along the top and, with
' ShowTabList, a button at the strip's right end listing the pages.
Imports System.ComponentModel

Namespace C1.Win.C1Command
    Public Enum ButtonLookFlags
        Text = 1
        Image = 2
        TextAndImage = 3
    End Enum
    Public Enum TabStyleEnum
        [Default] = 0
    End Enum
    Public Enum VisualStyle
        Custom = 0
    End Enum

    Public Class SelectedIndexChangingEventArgs
        Inherits CancelEventArgs
        Public ReadOnly CurrentIndex As Integer
        Public ReadOnly NewIndex As Integer
        Public Sub New(ByVal current As Integer, ByVal index As Integer)
            CurrentIndex = current
            NewIndex = index
        End Sub
    End Class

    Public Class TabUIStrings
        Public Property Content As String() = New String() {}
    End Class

    Public Class C1DockingTabPage
        Inherits Panel
        Private mtab_visible As Boolean = True
        Public Property CaptionVisible As Boolean
        Public Property TabVisible As Boolean
            Get
                Return mtab_visible
            End Get
            Set(ByVal value As Boolean)
                mtab_visible = value
                If Parent IsNot Nothing Then Parent.Invalidate()
            End Set
        End Property
        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            MyBase.OnTextChanged(e)
            If Parent IsNot Nothing Then Parent.Invalidate()
        End Sub
    End Class

    Public Class C1DockingTabPageCollection
        Private ReadOnly mowner As C1DockingTab
        Friend Sub New(ByVal owner As C1DockingTab)
            mowner = owner
        End Sub
        Private Function pages() As List(Of C1DockingTabPage)
            Return mowner.Controls.OfType(Of C1DockingTabPage)().ToList()
        End Function
        Default Public ReadOnly Property Item(ByVal index As Integer) As C1DockingTabPage
            Get
                Return pages()(index)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return pages().Count
            End Get
        End Property
        Public Function IndexOf(ByVal page As C1DockingTabPage) As Integer
            Return pages().IndexOf(page)
        End Function
        Public Sub Add(ByVal page As C1DockingTabPage)
            mowner.Controls.Add(page)
        End Sub
        Public Sub RemoveAt(ByVal index As Integer)
            mowner.Controls.Remove(Item(index))
        End Sub
        Public Sub Clear()
            For Each p In pages()
                mowner.Controls.Remove(p)
            Next
        End Sub
    End Class

    Public Class C1DockingTab
        Inherits Control
        Implements ISupportInitialize

        Private mselected As Integer = -1
        Private minit As Boolean = False
        Private mitem_size As Size = Size.Empty
        Private ReadOnly mpages As C1DockingTabPageCollection

        Public Event SelectedIndexChanging(ByVal sender As Object, ByVal e As SelectedIndexChangingEventArgs)
        Public Event SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

        Public Sub New()
            mpages = New C1DockingTabPageCollection(Me)
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        End Sub

        ' 設計時に設定される外観の値（描画には使わない）
        Public Property AcceptsCtrlTab As Boolean
        Public Property Animate As Boolean
        Public Property BorderStyle As BorderStyle
        Public Property Indent As Integer
        Public Shadows Property Padding As Point
        Public Property ShowSingleTab As Boolean = True
        Public Property ShowTabList As Boolean
        Public Property TabAreaSpacing As Integer
        Public Property TabLook As ButtonLookFlags = ButtonLookFlags.Text
        ''' <summary>
        ''' TabsCanFocus and AcceptsCtrlTab are only stored, and the stub handles no keys, so
        ''' Ctrl+Tab never switches pages here. C1DockingTab switches pages with Ctrl+Tab when
        ''' AcceptsCtrlTab is set.
        ''' </summary>
        Public Property TabsCanFocus As Boolean
        Public Property TabsSpacing As Integer
        Public Property TabStyle As TabStyleEnum
        Public Property VisualStyle As VisualStyle
        Public Property VisualStyleBase As VisualStyle
        Public ReadOnly Property UIStrings As New TabUIStrings

        Public ReadOnly Property TabPages As C1DockingTabPageCollection
            Get
                Return mpages
            End Get
        End Property
        Public ReadOnly Property TabCount As Integer
            Get
                Return mpages.Count
            End Get
        End Property

        Public Property ItemSize As Size
            Get
                Return mitem_size
            End Get
            Set(ByVal value As Size)
                mitem_size = value
                PerformLayout()
                Invalidate()
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return mselected
            End Get
            Set(ByVal value As Integer)
                If value = mselected OrElse value >= TabCount Then Return
                Dim e As New SelectedIndexChangingEventArgs(mselected, value)
                RaiseEvent SelectedIndexChanging(Me, e)
                If e.Cancel Then Return
                mselected = value
                show_selected()
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property SelectedTab As C1DockingTabPage
            Get
                Return If(mselected >= 0 AndAlso mselected < TabCount, mpages(mselected), Nothing)
            End Get
            Set(ByVal value As C1DockingTabPage)
                SelectedIndex = mpages.IndexOf(value)
            End Set
        End Property

        Private Function strip_height() As Integer
            If TabCount = 0 OrElse (TabCount = 1 AndAlso Not ShowSingleTab) Then Return 0
            Return If(mitem_size.Height > 0, mitem_size.Height, Font.Height + 8)
        End Function

        ' タブ見出しの矩形（表示するページのみ）
        Private Function tab_rects() As List(Of KeyValuePair(Of Integer, Rectangle))
            Dim lst As New List(Of KeyValuePair(Of Integer, Rectangle))
            Dim h As Integer = strip_height()
            If h = 0 Then Return lst
            Dim x As Integer = Indent
            For i As Integer = 0 To TabCount - 1
                Dim p As C1DockingTabPage = mpages(i)
                If Not p.TabVisible Then Continue For
                Dim w As Integer = If(mitem_size.Width > 0, mitem_size.Width, TextRenderer.MeasureText(p.Text, Font).Width + 12)
                lst.Add(New KeyValuePair(Of Integer, Rectangle)(i, New Rectangle(x, 0, w, h)))
                x += w + TabsSpacing
            Next
            Return lst
        End Function

        Private Sub show_selected()
            For i As Integer = 0 To TabCount - 1
                mpages(i).Visible = (i = mselected)
            Next
            PerformLayout()
            Invalidate()
        End Sub

        Protected Overrides Sub OnLayout(ByVal levent As LayoutEventArgs)
            MyBase.OnLayout(levent)
            Dim h As Integer = strip_height()
            For i As Integer = 0 To TabCount - 1
                mpages(i).SetBounds(0, h, Width, Math.Max(0, Height - h))
            Next
        End Sub

        Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            If TypeOf e.Control Is C1DockingTabPage Then
                If mselected < 0 AndAlso minit Then
                    mselected = 0
                    show_selected()
                ElseIf mselected < 0 Then
                    SelectedIndex = 0
                Else
                    e.Control.Visible = False
                End If
                PerformLayout()
                Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnControlRemoved(ByVal e As ControlEventArgs)
            MyBase.OnControlRemoved(e)
            If TypeOf e.Control Is C1DockingTabPage Then
                If mselected >= TabCount Then mselected = TabCount - 1
                show_selected()
            End If
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            For Each kv In tab_rects()
                Dim r As Rectangle = kv.Value
                e.Graphics.FillRectangle(If(kv.Key = mselected, SystemBrushes.Window, SystemBrushes.Control), r)
                e.Graphics.DrawRectangle(SystemPens.ControlDark, r.X, r.Y, r.Width - 1, r.Height - 1)
                TextRenderer.DrawText(e.Graphics, mpages(kv.Key).Text, Font, r, ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            Next
            If ShowTabList AndAlso strip_height() > 0 Then
                Dim r As Rectangle = list_rect()
                Dim c As New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
                e.Graphics.FillPolygon(SystemBrushes.ControlText, {New Point(c.X - 4, c.Y - 2), New Point(c.X + 4, c.Y - 2), New Point(c.X, c.Y + 2)})
            End If
        End Sub

        ' タブ一覧のボタン(ShowTabList)：ストリップの右端
        Private Function list_rect() As Rectangle
            Return New Rectangle(Width - 16, 0, 16, strip_height())
        End Function

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            For Each kv In tab_rects()
                If kv.Value.Contains(e.Location) Then SelectedIndex = kv.Key
            Next
            If ShowTabList AndAlso list_rect().Contains(e.Location) Then
                Dim menu As New ContextMenuStrip
                For i As Integer = 0 To TabCount - 1
                    Dim idx As Integer = i
                    Dim itm As New ToolStripMenuItem(mpages(i).Text) With {.Checked = (i = mselected)}
                    AddHandler itm.Click, Sub() SelectedIndex = idx
                    menu.Items.Add(itm)
                Next
                menu.Show(Me, New Point(Width, strip_height()), ToolStripDropDownDirection.BelowLeft)
            End If
        End Sub

        ' 初期化中(BeginInit～EndInit)はページを加えても選択のイベントを出さない
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            minit = True
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            minit = False
        End Sub
    End Class
End Namespace
