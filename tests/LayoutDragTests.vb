Imports System.Drawing
Imports System.Windows.Forms

' レイアウトで選択フィールドをマウスで動かす、選択フィールドをツールボックスへドラッグする
Public Class LayoutDragTests : Implements IDisposable
    ''' <summary>
    ''' Each test instance gets its own GUID folder, which Dispose deletes.
    ''' </summary>
    Private ReadOnly mdir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    ''' <summary>
    ''' At 100 DPI, 1 px is 0.254 mm, so 10 mm is 39 px.
    ''' </summary>
    Private Const DPI As Single = 100

    Public Sub New()
        TestSettings.EnsureLoaded()
        Directory.CreateDirectory(mdir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mdir, True)
    End Sub

    ' マウスで操作できるレイアウト表示(ピクセル)
    Private Class MouseLayout : Inherits ctlLayout
        Sub New(ByVal lab As clsLabel)
            MyBase.New(lab, 0, New SizeF(DPI, DPI))
        End Sub
        ''' <summary>
        ''' The sequence is a press at the first point, a move with the left button held at each
        ''' later point, and a release at the last point, in the order a real drag raises them.
        ''' </summary>
        Sub Drag(ByVal ParamArray pts() As Point)
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, pts(0).X, pts(0).Y, 0))
            For Each pt As Point In pts.Skip(1)
                OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, pt.X, pt.Y, 0))
            Next
            OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, pts.Last.X, pts.Last.Y, 0))
        End Sub
    End Class

    ' ドロップを受けられるツールボックスのグリッド
    Private Class DropGrid : Inherits ctlFieldToolGrid
        Sub Drop(ByVal obj As Object)
            Dim e As New DragEventArgs(New DataObject(obj), 0, -1000, -1000, DragDropEffects.Copy, DragDropEffects.Copy)
            ' Enter is raised before drop, in the same order as a real drag.
            OnDragEnter(e) : OnDragDrop(e)
        End Sub
    End Class

    Private Shared Function box(ByVal lab As clsLabel, ByVal rc As RectangleF) As clsLayoutField
        Dim fld As New clsLayoutField(lab, clsLayoutField.enFieldType.Shape, clsLayoutField.enFieldShapeType.BoxFill)
        fld.Location = rc.Location
        fld.Size = rc.Size
        ' The fields start selected, so pressing on one of them drags the whole selection.
        fld.SelectFlag = True
        lab.Label(0)(clsLabel.enLayer.Layout).Fields.Add(fld)
        Return fld
    End Function

    ' 選択済みのフィールドを押して 50,20 ピクセル動かすと選択フィールドが 12.7,5.08 mm 動き、ロックされたものは動かず、1回の Undo で戻る
    <Fact> Public Sub DraggingASelectedFieldMovesTheUnlockedSelectedFields()
        Using lab As New clsLabel(New SizeF(80, 50), Color.White), ctl As New MouseLayout(lab)
            Dim a As clsLayoutField = box(lab, New RectangleF(5, 5, 10, 10))
            Dim locked As clsLayoutField = box(lab, New RectangleF(40, 5, 10, 10))
            locked.LockFlag = True
            ' Records the state before the drag, so that one LoadForUndo returns to it.
            lab.SaveForUndo(True, 10)
            ctl.CreateControl()
            ctl.LayoutMakePrintImage(False)
            ' 10 mm is 39 px, which lies inside field a (5 to 15 mm). The drag ends 50,20 px away,
            ' which is 12.7,5.08 mm.
            Dim pt As New Point(CInt(10 * DPI / 25.4F), CInt(10 * DPI / 25.4F))
            ctl.Drag(pt, pt + New Size(20, 5), pt + New Size(50, 20))
            Assert.Equal(5 + 50 * 25.4F / DPI, a.Location.X, 3)
            Assert.Equal(5 + 20 * 25.4F / DPI, a.Location.Y, 3)
            ' The locked field was selected too, but it keeps its place.
            Assert.Equal(New PointF(40, 5), locked.Location)
            Assert.True(a.SelectFlag AndAlso locked.SelectFlag)
            Assert.True(lab.LoadForUndo())
            Assert.Equal(New PointF(5, 5), lab.Label(0)(clsLabel.enLayer.Layout).Fields(0).Location)
        End Using
    End Sub

    ' 動かした後でレイアウトが渡すドラッグの中身(選択フィールドのコピーとプレビュー)をツールボックスのグリッドが新しい項目にし、ページと一緒に保存される
    <Fact> Public Sub ToolboxGridTakesTheSelectedFieldsTheLayoutHandsOut()
        Using lab As New clsLabel(New SizeF(80, 50), Color.White), ctl As New MouseLayout(lab), grd As New DropGrid
            Dim a As clsLayoutField = box(lab, New RectangleF(20, 10, 10, 10))
            a.FillColor = Color.Blue
            ctl.CreateControl()
            ctl.LayoutMakePrintImage(False)
            ' 25,15 mm is the centre of field a. The drag then moves it 40 px, or 10.16 mm, to the
            ' right.
            Dim pt As New Point(CInt(25 * DPI / 25.4F), CInt(15 * DPI / 25.4F))
            ctl.Drag(pt, pt + New Size(40, 0))
            Dim page As New clsFieldToolPage
            grd.Cols.Count = 2
            grd.ToolPage = page
            grd.UpdatePage()
            ' The data the layout hands out for the selection is dropped on the grid as if dragged
            ' there.
            grd.Drop(ctl.SelectedDragObject())
            Assert.Equal(1, page.Items.Count)
            Assert.True(page.EditFlag)
            Dim fn As String = Path.Combine(mdir, "Page01.LNFX")
            Assert.True(page.SavePage(fn))
            Dim itm As clsFieldToolItem = clsFieldToolPage.LoadPage(fn).Items(0)
            Assert.Equal(clsFieldToolItem.enToolItemType.Fields, itm.Type)
            Assert.Equal(a.Size, itm.Fields(0).Size)
            ' Field a sat at 30 mm or more after the move, but the stored copy sits near the
            ' origin, so item fields are kept relative to their own top-left.
            Assert.True(itm.Fields(0).Location.X < 1 AndAlso itm.Fields(0).Location.Y < 1)
            Using bmp As New Bitmap(itm.PreviewImage)
                ' The preview's centre pixel shows the blue fill of the copied box.
                Assert.Equal(Color.Blue.ToArgb, bmp.GetPixel(bmp.Width \ 2, bmp.Height \ 2).ToArgb)
            End Using
        End Using
    End Sub
End Class
