' Displays a field tool page as a two-column grid, one row per item at the same index: column 0
' holds the expand or collapse glyph for categories, column 1 the text or picture. UpdatePage
' rebuilds all rows from ToolPage, while clicks, CategoryExpand and the Delete key keep rows, item
' Expand flags and the page edit flag in step. Pressing and moving past the system drag size drags
' a copy of a Fields item, and dropping such an object inserts a new Fields item and rebuilds the
' page. ToolPage must be assigned before the handlers run.
Imports C1.Win.C1FlexGrid
Imports System.Xml.XPath
Namespace Luna
Public Class ctlFieldToolGrid : Inherits C1FlexGrid
    Private mdrop_own As Boolean = False
    Private mtool_page As clsFieldToolPage = Nothing
    Private mtooltip As New ToolTip
    Private Shared img_plus As Image = Nothing ' + 9x9
    Private Shared img_minus As Image = Nothing ' - 9x9

    Public Sub New()
        MyBase.New()
        ' The plus and minus glyphs are shared by all grids and loaded from embedded resources
        ' once, by the first instance created.
        If img_plus Is Nothing Then
            Dim asm As System.Reflection.Assembly
            asm = System.Reflection.Assembly.GetExecutingAssembly()
            img_plus = Image.FromStream(asm.GetManifestResourceStream(asm.GetName.Name + ".Plus9.bmp"))
            img_minus = Image.FromStream(asm.GetManifestResourceStream(asm.GetName.Name + ".Minus9.bmp"))
        End If
    End Sub
    ''' <summary>
    ''' When False, dropping an object that was dragged out of this same grid is ignored.
    ''' </summary>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property DropOwnEnable() As Boolean
        Get
            Return mdrop_own
        End Get
        Set(ByVal value As Boolean)
            mdrop_own = value
        End Set
    End Property
    Public Property ToolPage() As clsFieldToolPage
        Get
            Return mtool_page
        End Get
        Set(ByVal value As clsFieldToolPage)
            mtool_page = value
        End Set
    End Property

    ''' <summary>
    ''' Opens or closes every category at once: each category gets the new Expand flag and glyph,
    ''' and every other row gets its DisplayHeight or zero. Rows are matched to page items by index,
    ''' so the grid must have been filled by UpdatePage.
    ''' </summary>
    Public Sub CategoryExpand(ByVal expand As Boolean)
        BeginUpdate()
        For i As Integer = 0 To Rows.Count - 1
            Dim itm As clsFieldToolItem = mtool_page(i)
            If itm.Type = clsFieldToolItem.enToolItemType.Category Then
                itm.Expand = expand
                SetCellImage(i, 0, If(expand, img_minus, img_plus))
            Else
                Rows(i).HeightDisplay = If(expand, itm.DisplayHeight, 0)
            End If
            itm = Nothing
        Next
        EndUpdate()
    End Sub

    ''' <summary>
    ''' Rows are sized to the item count, then each item fills its row; expand_flag carries the
    ''' Expand of the latest category down to the items below it, and items before any category stay
    ''' visible. Example: Category (Expand False), Text (height 50), Category (Expand True), Image
    ''' (height 50) gives row heights 20, 0, 20, 50.
    ''' </summary>
    Public Sub UpdatePage()
        SuspendLayout()
        BeginUpdate()
        Rows.Count = mtool_page.Items.Count
        Dim row As Integer = 0
        Dim expand_flag As Boolean = True
        For Each itm As clsFieldToolItem In mtool_page.Items
            Select Case itm.Type
                Case clsFieldToolItem.enToolItemType.Category
                    SetCellImage(row, 0, If(itm.Expand, img_minus, img_plus))
                    SetCellImage(row, 1, Nothing)
                    SetData(row, 1, itm.Text)
                    Rows(row).HeightDisplay = 20
                    expand_flag = itm.Expand
                Case clsFieldToolItem.enToolItemType.Text
                    SetCellImage(row, 1, Nothing)
                    SetData(row, 1, itm.Text)
                Case clsFieldToolItem.enToolItemType.Image
                    SetData(row, 1, "")
                    SetCellImage(row, 1, itm.Image)
                Case clsFieldToolItem.enToolItemType.Fields
                    ' Fields rows show the stored preview picture, not the fields themselves.
                    SetData(row, 1, "")
                    SetCellImage(row, 1, itm.PreviewImage)
            End Select
            If itm.Type <> clsFieldToolItem.enToolItemType.Category Then
                SetCellImage(row, 0, Nothing)
                Rows(row).HeightDisplay = If(expand_flag, itm.DisplayHeight, 0)
            End If
            row += 1
        Next
        ' Column 0 is a narrow glyph-only column; column 1 scales pictures to the cell.
        With Cols(0)
            .WidthDisplay = 16
            .ImageAlign = ImageAlignEnum.CenterCenter
            .ImageAndText = False
        End With
        Cols(1).ImageAlign = ImageAlignEnum.Scale
        Cols(1).ImageAndText = True
        ResumeLayout()
        EndUpdate()

    End Sub

    Protected Overrides Sub OnAfterEdit(e As C1.Win.C1FlexGrid.RowColEventArgs)
        MyBase.OnAfterEdit(e)
        ' The edited cell's value becomes the item's Text, and the page is marked changed.
        mtool_page.Item(e.Row).Text = Me.Item(e.Row, e.Col)
        mtool_page.EditFlag = True
    End Sub

    Protected Overrides Sub OnOwnerDrawCell(ByVal e As OwnerDrawCellEventArgs)
        MyBase.OnOwnerDrawCell(e)
        ' Cells already drawn by a handler of the base event are left alone.
        If e.Handled Then Exit Sub
        'セルの背景を（ｸﾞﾗﾃﾞｰｼｮﾝ）ﾎﾜｲﾄからｽｶｲﾌﾞﾞﾙｰにします
        If e.Col = 1 AndAlso mtool_page.Item(e.Row).Type = clsFieldToolItem.enToolItemType.Category Then
            Using gb As New Drawing2D.LinearGradientBrush( _
             e.Bounds, _
             Color.Snow, _
             Color.SkyBlue, _
             Drawing2D.LinearGradientMode.Vertical)
                e.Graphics.FillRectangle(gb, e.Bounds)
            End Using
            'テキストを描画する
            e.DrawCell(DrawCellFlags.Content)
            ' Marking it handled stops the grid from painting its default background over the
            ' gradient.
            e.Handled = True
        End If
    End Sub

    Protected Overrides Sub OnMouseClick(e As System.Windows.Forms.MouseEventArgs)
        If Me.DesignMode Then Exit Sub
        MyBase.OnMouseClick(e)
        If e.Button <> Windows.Forms.MouseButtons.Left Then Exit Sub
        Dim row As Integer = Me.Row
        If mtool_page.Item(row).Type = clsFieldToolItem.enToolItemType.Category Then
            ' カテゴリー下のItem表示切り替え
            BeginUpdate()
            ' Toggling walks down from the clicked category and stops at the next category, so
            ' only its own items change height. Example: clicking a collapsed category with two
            ' Text rows of height 50 below it sets both rows to 50.
            Dim bflg As Boolean = Not mtool_page.Item(row).Expand
            mtool_page.Item(row).Expand = bflg
            SetCellImage(row, 0, If(bflg, img_minus, img_plus))
            For i As Integer = Me.Row + 1 To Rows.Count - 1
                Dim itm As clsFieldToolItem = mtool_page.Item(i)
                If itm.Type = clsFieldToolItem.enToolItemType.Category Then
                    Exit For
                End If
                Rows(i).HeightDisplay = If(bflg, itm.DisplayHeight, 0)
                itm = Nothing
            Next
            ' Category clicks turn selection highlighting off; clicking any other row turns it
            ' back on.
            HighLight = HighLightEnum.Never
            EndUpdate()
        Else
            HighLight = HighLightEnum.Always
        End If
    End Sub

    Protected Overrides Sub OnMouseEnterCell(e As C1.Win.C1FlexGrid.RowColEventArgs)
        MyBase.OnMouseEnterCell(e)
    End Sub

    Protected Overrides Sub OnKeyUp(e As System.Windows.Forms.KeyEventArgs)
        Dim row As Integer = Me.Row
        With mtool_page
            ' Categories cannot be removed with the Delete key.
            If .Item(row).Type <> clsFieldToolItem.enToolItemType.Category Then
                Select Case e.KeyCode
                    Case Keys.Delete
                        ' 項目削除
                        If MsgBox(clsMessage.Text("1項目を削除しますか"), MsgBoxStyle.Information + MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                            ' The grid row and the page item are removed at the same index to keep
                            ' both lists aligned.
                            Me.Rows.Remove(row)
                            .Items.RemoveAt(row)
                            .EditFlag = True
                            e.Handled = True
                        End If
                End Select
            End If
        End With
        MyBase.OnKeyUp(e)
    End Sub

    ''' <summary>
    ''' Set by OnMouseDown; the drag begins in OnMouseMove only once the pointer leaves
    ''' drag_start_rectangle, and OnMouseUp clears the start point.
    ''' </summary>
    Private drag_start_position As Point = Point.Empty ' ドラッグ開始位置
    Private drag_start_rectangle As Rectangle = Rectangle.Empty ' ドラッグ範囲
    Private drag_object As Object = Nothing

    Protected Overrides Sub OnMouseMove(e As System.Windows.Forms.MouseEventArgs)
        If Not drag_start_position.IsEmpty AndAlso _
           Not drag_start_rectangle.IsEmpty AndAlso _
           Not drag_start_rectangle.Contains(e.Location) Then
            If Not drag_start_rectangle.IsEmpty Then
                ' Clearing the rectangle lets one press start at most one drag.
                drag_start_rectangle = Rectangle.Empty
                With mtool_page.Item(Me.Row)
                    Select Case .Type
                        ' Text and Image items produce no drag object, so nothing is dragged from
                        ' them.
                        Case clsFieldToolItem.enToolItemType.Text
                        Case clsFieldToolItem.enToolItemType.Image
                        Case clsFieldToolItem.enToolItemType.Fields
                            ' The dragged object carries duplicated fields and a bitmap copy of
                            ' the preview, so the drop target gets its own data.
                            Dim bmp As New Bitmap(.PreviewImage)
                            If .PreviewImageDPI.Width > 0 AndAlso .PreviewImageDPI.Height > 0 Then bmp.SetResolution(.PreviewImageDPI.Width, .PreviewImageDPI.Height)
                            drag_object = New clsDragDropObject(clsDragDropObject.enDdObject.LayoutFields, .FieldsDuplicate, bmp)
                    End Select
                End With
                ' drag_object stays set after the drag, so OnDragDrop can recognise a drop back
                ' onto this grid.
                If drag_object IsNot Nothing Then
                    Dim de As System.Windows.Forms.DragDropEffects = _
                    Me.DoDragDrop(drag_object, DragDropEffects.Copy)
                End If
            End If
        End If
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Exit Sub
        drag_object = Nothing
        drag_start_position = e.Location
        ' A DragSize box centred on the press point; for example, a 4x4 drag size at (100, 50)
        ' gives the rectangle from (98, 48) to (102, 52).
        drag_start_rectangle = New Rectangle(e.X - SystemInformation.DragSize.Width \ 2, e.Y - SystemInformation.DragSize.Height \ 2, SystemInformation.DragSize.Width, SystemInformation.DragSize.Height)
    End Sub

    Protected Overrides Sub OnMouseUp(e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)
        drag_start_position = Point.Empty
    End Sub

    Public Event GridDragEnter(ByVal sender As Object, ByVal e As DragEventArgs)
    Private allow_drop As Boolean = False
    Protected Overrides Sub OnDragEnter(e As System.Windows.Forms.DragEventArgs)
        MyBase.OnDragEnter(e)
        ' A drop is accepted for a clsDragDropObject or for files whose first entry loads as an
        ' image; the result is kept in allow_drop for OnDragDrop.
        allow_drop = False
        If e.Data.GetDataPresent(GetType(clsDragDropObject)) Then
            allow_drop = True
        ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
            'ドラッグされているものを取得する
            Dim fn() As String = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
            Dim path As String = fn(0)
            Dim img As Image = Nothing
            ' A file that fails to load as an image leaves the drop refused.
            Try
                img = ImageFromFile(path)
                '拡張子が.ICOのファイルで、かつ16色の時は、
                '16x16の小さいアイコンなので受付けない
                If clsFileName.GetExtension(path, "").ToUpper = ".ICO" AndAlso _
                    img.Palette.Entries.Count = 16 Then
                    img.Dispose()
                Else
                    allow_drop = True
                    img.Dispose()
                End If
            Catch ex As Exception
            End Try
        End If
        If allow_drop Then
            ' GridDragEnter is raised only for accepted drags.
            RaiseEvent GridDragEnter(Me, e)
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Protected Overrides Sub OnDragOver(e As System.Windows.Forms.DragEventArgs)
        MyBase.OnDragOver(e)
    End Sub

    Protected Overrides Sub OnDragLeave(e As System.EventArgs)
        MyBase.OnDragLeave(e)
        ' Leaving the grid cancels acceptance, so a drop without a new DragEnter is ignored.
        allow_drop = False
    End Sub

    Protected Overrides Sub OnDragDrop(e As System.Windows.Forms.DragEventArgs)
        MyBase.OnDragDrop(e)
        If Not allow_drop Then Exit Sub
        allow_drop = False

        ' Only clsDragDropObject data is inserted here; an accepted file drop adds nothing in this
        ' method.
        If e.Data.GetDataPresent(GetType(clsDragDropObject)) Then
            Dim ddobj As clsDragDropObject = DirectCast(e.Data.GetData(GetType(clsDragDropObject)), clsDragDropObject)
            Dim fld As List(Of clsLayoutField) = ddobj.Fields
            ' The dropped object equals the one this grid started dragging, so this is a drop of
            ' its own item back onto itself.
            If drag_object IsNot Nothing AndAlso _
            drag_object.Equals(ddobj) Then
                ' ドラッグしたものを自身にドロップした場合は、複製するかどうか問合せを行う
                If Not mdrop_own Then
                    Exit Sub
                End If
                If MsgBox(clsMessage.Text("ドロップした内容を複製しますか"), MsgBoxStyle.YesNo + MsgBoxStyle.Information) <> MsgBoxResult.Yes Then
                    Exit Sub
                End If
            End If
            Dim drop_point As Point = Me.PointToClient(New Point(e.X, e.Y))
            Dim row As Integer
            ' Dropping outside any cell appends; otherwise the new item goes just below the row
            ' under the pointer, so a drop on row 3 inserts at index 4.
            If Me.HitTest(drop_point).Type = HitTestTypeEnum.None Then
                ' 最後尾に追加
                row = Me.Rows.Count
            Else
                row = Me.HitTest(drop_point).Row
                With mtool_page.Item(row)
                    If .Type = clsFieldToolItem.enToolItemType.Category Then
                        row += 1
                    Else
                        row += 1
                    End If
                End With
            End If

            ' The new item takes the dropped fields and preview, and UpdatePage then rebuilds
            ' every row so the grid and the list match again.
            Dim itm As New clsFieldToolItem(clsFieldToolItem.enToolItemType.Fields, "Fields", fld)
            itm.PreviewImage = ddobj.PreviewImage
            itm.PreviewImageDPI = ddobj.PreviewImageDPI
            mtool_page.Items.Insert(row, itm)
            UpdatePage()
            mtool_page.EditFlag = True
        End If
    End Sub

End Class
End Namespace
