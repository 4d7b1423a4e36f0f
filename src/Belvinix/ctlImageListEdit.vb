' Provides an editor for a grid-shaped layout of image keys, backed by two FlexGrids: grdImageList
' holds the layout being edited, and grdImageStock shows every key of one image group as a
' palette. Setup stores the image list, group and key rows, then setup_cell fills both grids and
' sizes the control from the shared ItemSize, so ItemSize must be set before Setup. Keys are
' dragged from either grid onto grdImageList, or edited there with Delete and Insert, and each
' edit raises ValueChanged. Cells are owner-drawn with the image for their key, and EditValue
' turns the layout back into text.
Imports C1.Win.C1FlexGrid

Namespace Luna
Public Class ctlImageListEdit
    ''' <summary>
    ''' Shared by every instance, so changing ItemSize affects the cell size and drawing of all
    ''' these editors.
    ''' </summary>
    Private Shared mimage_size As Size

    Private mimage_list As clsImageList
    Private mimage_group As String = ""
    ''' <summary>
    ''' One string array per layout row; each element becomes one cell of grdImageList.
    ''' </summary>
    Private mimage_keys As List(Of String()) = Nothing

    Private drag_start_position As Point = Point.Empty
    Private drag_start_rectangle As Rectangle = Rectangle.Empty
    Private drag_object As Object = Nothing
    Private drag_source As Object = Nothing
    ''' <summary>
    ''' -1 in these two fields means the drag has no source cell in grdImageList, as when it starts
    ''' from the stock grid.
    ''' </summary>
    Private drag_cell_row As Integer = -1
    Private drag_cell_col As Integer = -1

    Public Event ValueChanged(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New()
        InitializeComponent()
        ' Both grids share one MouseDown handler, which tells them apart by comparing the sender.
        AddHandler grdImageList.MouseDown, AddressOf grdImageList_MouseDown
        AddHandler grdImageStock.MouseDown, AddressOf grdImageList_MouseDown
    End Sub

    '===========================================================================
    ' 	機能 : フィールドリストをセットする
    '	引数 : img      - イメージリスト
    ' 　　   grp      - イメージグループ名
    ' 　　   keys     - テーブル項目のキー
    '===========================================================================
    Public Sub [Setup](ByVal img As clsImageList, ByVal grp As String, ByVal keys As List(Of String()))
        mimage_list = img
        mimage_group = grp
        mimage_keys = keys
        ' Nothing is built until both the image list and the keys are non-Nothing.
        Call setup_cell()
    End Sub

    '===========================================================================
    '	機能 : フィールドの集合を返す
    '	引数 : なし
    '	戻値 : String
    '===========================================================================
    Public Function EditValue(ByVal delim As String, ByVal fixdigit As Integer) As String
        ' Rows with no string cells are skipped, and the remaining rows are joined by newlines.
        ' With delim "" and fixdigit 3, an empty cell becomes three spaces. Placeholder "⊔" cells
        ' are output as they stand.
        Dim buf As New System.Text.StringBuilder
        For r As Integer = 0 To grdImageList.Rows.Count - 1
            Dim lst As New List(Of String)
            Dim s As String
            For c As Integer = 0 To grdImageList.Cols.Count - 1
                s = TryCast(grdImageList.GetData(r, c), String)
                If s IsNot Nothing Then
                    If s.Length = 0 AndAlso delim.Length = 0 AndAlso fixdigit > 0 Then
                        s = New String(" "c, fixdigit)
                    End If
                    lst.Add(s)
                End If
            Next
            If lst.Count > 0 Then
                ' A non-zero length converts to True, so the newline goes only between rows.
                If buf.Length Then buf.Append(vbNewLine)
                buf.Append(String.Join(delim, lst.ToArray))
            End If
        Next
        Return buf.ToString
    End Function

    Public Function ViewSize() As Size
        With grdImageList
            Return Me.Size
        End With
    End Function

    Public Shared Property ItemSize() As Size
        Get
            Return mimage_size
        End Get
        Set(ByVal v As Size)
            mimage_size = v
        End Set
    End Property

    Private Sub setup_cell()
        If mimage_list Is Nothing Then Exit Sub
        If mimage_keys Is Nothing Then Exit Sub

        ' Clear(ClearFlags.Content) keeps the existing rows and columns, so the grid only grows to
        ' fit the key rows. Each cell is 4 pixels larger than the item size: with 16x16 items and
        ' a 3x4 layout, cells are 20 pixels, height is 3*20+4=64 and width 4*20+6=86.
        With grdImageList
            .BeginUpdate()
            .SuspendLayout()
            .Clear(ClearFlags.Content)

            Dim r, c As Integer
            Dim lst() As String
            Dim av As String
            r = 0
            For Each lst In mimage_keys
                c = 0
                For Each av In lst
                    If r >= .Rows.Count Then .AddItem(New Object() {Nothing})
                    If c >= .Cols.Count Then .Cols.Add()
                    ' Keys are upper-cased here, in the stock grid and in the cell text the
                    ' drawing code looks up.
                    .SetData(r, c, av.ToUpper)
                    c += 1
                Next
                r += 1
            Next
            For r = 0 To .Rows.Count - 1
                .Rows(r).HeightDisplay = mimage_size.Height + 4
            Next
            For c = 0 To .Cols.Count - 1
                .Cols(c).WidthDisplay = mimage_size.Width + 4
            Next
            .Height = .Rows.Count * (mimage_size.Height + 4) + 4
            .Width = .Cols.Count * (mimage_size.Width + 4) + 6

            .EndUpdate()
            .ResumeLayout()
        End With

        With grdImageStock
            .BeginUpdate()
            .SuspendLayout()
            .Clear(ClearFlags.Content)

            Dim r, c As Integer
            r = 0
            c = 0
            ' Stock keys are sorted and filled row by row. The existing column count sets the wrap
            ' point, and rows are added as needed.
            Dim lst() As String = mimage_list.ItemKeys(mimage_group)
            Array.Sort(lst)
            For Each av As String In lst
                If r >= .Rows.Count Then .AddItem(New Object() {Nothing})
                .SetData(r, c, av.ToUpper)
                c += 1
                If c >= .Cols.Count Then
                    r += 1
                    c = 0
                End If
            Next
            For r = 0 To .Rows.Count - 1
                .Rows(r).HeightDisplay = mimage_size.Height + 4
            Next
            For c = 0 To .Cols.Count - 1
                .Cols(c).WidthDisplay = mimage_size.Width + 4
            Next
            .Height = .Rows.Count * (mimage_size.Height + 4) + 4
            .Width = grdImageList.Width
            .EndUpdate()
            .ResumeLayout()
        End With

        ' These lines read Cols(0) and Rows(0), so grdImageList needs at least one row and column.
        ' The control is sized for six rows, and the splitter gives two rows plus 8 pixels to the
        ' first panel: with 20-pixel rows, SplitterDistance is 48.
        Me.Width = (grdImageList.Cols(0).WidthDisplay * grdImageList.Cols.Count) + spPanel.Panel1.Padding.Left * 2 + 4 + 8
        Me.Height = (grdImageList.Rows(0).HeightDisplay * 6) + spPanel.Panel1.Padding.Top * 2 + spPanel.SplitterWidth + 4 + 8
        spPanel.SplitterDistance = grdImageList.Rows(0).HeightDisplay * 2 + 8

    End Sub

    Private Sub ctlImageListEdit_Enter(sender As Object, e As EventArgs) Handles Me.Enter
        grdImageList.Select()
    End Sub

    Private Sub grdImageList_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles grdImageList.KeyPress
        Select Case e.KeyChar
            Case Chr(Keys.X)
            Case Chr(Keys.X + 32)
        End Select
    End Sub

    Private Sub grdImageList_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles grdImageList.KeyUp
        Dim g As C1FlexGrid = CType(sender, C1FlexGrid)
        Dim s As String
        Dim i As Integer
        Select Case e.KeyCode
            Case Keys.Delete
                With g
                    s = TryCast(.GetData(.Row, .Col), String)
                    ' Pressing Delete on a filled cell first turns it into the "⊔" placeholder;
                    ' pressing it again removes the cell. For example, [A,B,C,D] with the cursor
                    ' on B becomes [A,⊔,C,D], then [A,C,D,Nothing].
                    If s Is Nothing OrElse s.Length = 0 OrElse s = "⊔" Then
                        For i = .Col To .Cols.Count - 2
                            .SetData(.Row, i, .GetData(.Row, i + 1))
                        Next
                        .SetData(.Row, .Cols.Count - 1, Nothing)
                    Else
                        .SetData(.Row, .Col, "⊔")
                    End If
                End With
                RaiseEvent ValueChanged(Me, New EventArgs)
            Case Keys.Insert
                With g
                    ' Insert shifts the row right from the cursor and puts a placeholder at the
                    ' cursor; the last column's value is dropped.
                    For i = .Cols.Count - 1 To .Col + 1 Step -1
                        .SetData(.Row, i, .GetData(.Row, i - 1))
                    Next
                    .SetData(.Row, .Col, "⊔")
                    RaiseEvent ValueChanged(Me, New EventArgs)
                End With
        End Select
    End Sub

    Private Sub grdImageList_MouseEnterCell(sender As Object, e As RowColEventArgs) Handles grdImageList.MouseEnterCell,
        grdImageStock.MouseEnterCell
        Dim g As C1FlexGrid = CType(sender, C1FlexGrid)
        Dim s As String
        s = TryCast(g.GetData(e.Row, e.Col), String)
        ' Only layout cells get the Delete/Insert hint, passed through clsMessage.Text; stock
        ' cells show just their key.
        If s IsNot Nothing AndAlso g Is grdImageList Then
            If s.Length > 0 Then s &= vbNewLine
            s &= clsMessage.Text("Del:削除／Ins:挿入")
        End If
        tooltipGrid.SetToolTip(g, s)
    End Sub

    Private Sub grdImageList_MouseLeaveCell(sender As Object, e As RowColEventArgs) Handles grdImageList.MouseLeaveCell,
        grdImageStock.MouseLeaveCell
        Dim g As C1FlexGrid = CType(sender, C1FlexGrid)
        tooltipGrid.SetToolTip(g, Nothing)
    End Sub

    Private Sub grdImageList_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles grdImageList.DragDrop
        Dim g As C1FlexGrid = CType(sender, C1FlexGrid)
        ' Only text is accepted, which matches the key string passed to DoDragDrop in MouseMove.
        If Not e.Data.GetDataPresent(DataFormats.Text) Then Exit Sub

        Dim p As Point = g.PointToClient(New Point(e.X, e.Y))
        Dim hti As HitTestInfo = g.HitTest(p)

        Dim r As Integer = hti.Row
        Dim c As Integer = hti.Column

        With g
            Dim i As Integer
            If Not (.IsCellFixed(r, c)) Then
                ' Dropping a layout cell back onto its own cell does nothing.
                If r <> Me.drag_cell_row OrElse drag_cell_col <> c Then
                    ' A drag from the layout moves the key: its source cell is removed by shifting
                    ' the rest of the row left before the target cell is read. A drag from the
                    ' stock grid copies the key.
                    If drag_source Is grdImageList Then
                        For i = drag_cell_col To .Cols.Count - 2
                            .SetData(drag_cell_row, i, .GetData(drag_cell_row, i + 1))
                        Next
                        .SetData(drag_cell_row, .Cols.Count - 1, Nothing)
                    End If
                    Dim s As String = TryCast(.GetData(r, c), String)
                    ' An occupied target pushes its row one column right, and the last column's
                    ' value is lost.
                    If s IsNot Nothing AndAlso s.Length > 0 Then
                        For i = .Cols.Count - 1 To c + 1 Step -1
                            .SetData(r, i, .GetData(r, i - 1))
                        Next
                    End If
                    Dim o As String = CStr(e.Data.GetData(DataFormats.Text))
                    .SetData(r, c, o)
                    ' Empty cells left of the drop become placeholders, so the row has no gaps.
                    ' Dropping into column 3 of [A,Nothing,Nothing,...] gives [A,⊔,⊔,key].
                    For i = c - 1 To 0 Step -1
                        If .GetData(r, i) Is Nothing Then
                            .SetData(r, i, "⊔")
                        End If
                    Next
                    RaiseEvent ValueChanged(Me, New EventArgs)
                End If
            End If
        End With
    End Sub

    Private Sub grdImageList_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles grdImageList.DragOver
        If e.Data.GetDataPresent(DataFormats.Text) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

    ' ドラッグ開始位置と元のセルを覚える（在庫側からは元のセルなし）
    Private Sub grdImageList_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        Dim g As C1FlexGrid = CType(sender, C1FlexGrid)
        Dim hti As HitTestInfo = g.HitTest(e.Location)
        ' Each press clears the drag state first. A drag is armed only by a left press on a
        ' non-empty cell.
        drag_start_position = Point.Empty
        drag_object = Nothing
        drag_source = g
        drag_cell_row = -1
        drag_cell_col = -1
        If e.Button <> MouseButtons.Left OrElse hti.Row < 0 OrElse hti.Column < 0 Then Exit Sub
        Dim s As String = TryCast(g.GetData(hti.Row, hti.Column), String)
        If s Is Nothing OrElse s.Length = 0 Then Exit Sub
        If g Is grdImageList Then
            drag_cell_row = hti.Row
            drag_cell_col = hti.Column
        End If
        drag_object = s
        drag_start_position = e.Location
        Dim ds As Size = SystemInformation.DragSize
        ' A rectangle of SystemInformation.DragSize centred on the press point; the drag starts
        ' only once the pointer leaves it.
        drag_start_rectangle = New Rectangle(New Point(e.X - ds.Width \ 2, e.Y - ds.Height \ 2), ds)
    End Sub

    ' ボタンを離したらドラッグしない
    Private Sub grdImageList_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles grdImageList.MouseUp, grdImageStock.MouseUp
        ' Clearing the start position disarms a drag that has not begun.
        drag_start_position = Point.Empty
    End Sub

    Private Sub grdImageList_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles grdImageList.MouseMove, grdImageStock.MouseMove
        Dim g As C1FlexGrid = CType(sender, C1FlexGrid)
        If Not Me.drag_start_position.IsEmpty Then
            If drag_start_rectangle.IsEmpty OrElse _
                drag_start_rectangle.Contains(e.Location) Then
                'none
            Else
                If Not drag_start_rectangle.IsEmpty Then
                    ' The rectangle is emptied before DoDragDrop, so one press starts at most one
                    ' drag.
                    drag_start_rectangle = Rectangle.Empty
                    If drag_object IsNot Nothing Then
                        ' DoDragDrop returns only when the drop finishes, and the drop handler
                        ' reads the drag_cell fields set at MouseDown.
                        Dim r As DragDropEffects = Me.DoDragDrop(drag_object, DragDropEffects.Copy)
                        drag_start_position = Point.Empty
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub grdTable_OwnerDrawCell(sender As Object, e As OwnerDrawCellEventArgs) Handles grdImageList.OwnerDrawCell,
    grdImageStock.OwnerDrawCell

        Dim g As C1FlexGrid = CType(sender, C1FlexGrid)
        Dim s As String = e.Text
        ' The image is requested at the shared item size and drawn at offset (2,2) inside a bitmap
        ' 2 pixels larger than the image.
        Dim rct_draw As Rectangle = New Rectangle(New Point(2, 2), mimage_size)
        Dim bmp As Image = Nothing
        Dim gr As Graphics = Nothing
        If s.Length > 0 Then
            Try
                Dim img As Image = mimage_list.ItemImage(mimage_group, s, rct_draw.Size)
                If img IsNot Nothing Then
                    Dim rct As Rectangle = New Rectangle(0, 0, rct_draw.Width + 2, rct_draw.Height + 2)
                    ' During measuring passes nothing is drawn, and the handler returns before any
                    ' bitmap is made.
                    If e.Measuring Then Exit Sub

                    bmp = New Bitmap(rct.Width, rct.Height)

                    gr = Graphics.FromImage(bmp)
                    With gr
                        .CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                        .InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        .DrawImage(img, rct_draw)
                        .Dispose()
                    End With
                    ' The temporary bitmap is handed to DrawCell as the cell image, then detached
                    ' and disposed once the cell is painted.
                    e.Image = bmp
                    e.DrawCell(DrawCellFlags.All)
                    e.Handled = True
                    e.Image = Nothing
                    bmp.Dispose()
                Else
                    ' A key with no image in the group is marked with a green cross over the cell
                    ' bounds.
                    e.Graphics.DrawLine(Pens.Green, e.Bounds.X, e.Bounds.Y, e.Bounds.Right, e.Bounds.Bottom)
                    e.Graphics.DrawLine(Pens.Green, e.Bounds.X, e.Bounds.Bottom, e.Bounds.Right, e.Bounds.Top)
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

End Class
End Namespace
