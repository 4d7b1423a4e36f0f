Imports System.Drawing
Imports System.Windows.Forms

' パターン: フィールド全種の保存と読み込み、面の描画、選択、元に戻す、ブロック、画像リスト
Public Class LabelModelTests : Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own GUID folder, and
    ''' Dispose removes it.
    ''' </summary>
    Private ReadOnly mdir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    ''' <summary>
    ''' One DPI serves both rendering and the pixel maths: mm times 200 / 25.4 gives pixels, so 10
    ''' mm is 79 px and 80 mm is 630 px.
    ''' </summary>
    Private Const DPI As Single = 200

    Public Sub New()
        TestSettings.EnsureLoaded()
        Directory.CreateDirectory(mdir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Fields load image, grid and block files from mdir, so the shared image list cache is
        ' cleared before that folder is deleted.
        clsImageList.ImageListCacheClear()
        Directory.Delete(mdir, True)
    End Sub

    ' 4 x 1 セル(赤、緑、青、黒)の画像
    Private Shared Function cells(ByVal w As Integer) As Bitmap
        ' The bitmap is 4w by w pixels: four squares, each w pixels wide, filled left to right.
        Dim bmp As New Bitmap(w * 4, w)
        Using g As Graphics = Graphics.FromImage(bmp)
            For i As Integer = 0 To 3
                Using br As New SolidBrush({Color.Red, Color.Lime, Color.Blue, Color.Black}(i))
                    g.FillRectangle(br, i * w, 0, w, w)
                End Using
            Next
        End Using
        Return bmp
    End Function

    ' 組画像 cells.LNGX (キー A B C D)
    Private Function grid_file() As String
        Dim fn As String = Path.Combine(mdir, "cells.LNGX")
        Using grd As New clsGridImage
            ' cells(20) is 80 by 20 px. With 20 by 20 dots per cell at 100 DPI, each cell prints
            ' 5.08 mm wide, and labels A to D name red, lime, blue and black in order.
            grd.ImageMemory = ImageToByte(cells(20))
            grd.Dot = New Size(20, 20)
            grd.Dpi = 100
            grd.Labels = {"A", "B", "C", "D"}
            Assert.True(grd.Save(fn))
        End Using
        Return fn
    End Function

    Private Shared Function add(ByVal lab As clsLabel, ByVal typ As clsLayoutField.enFieldType, ByVal sub_type As Integer, ByVal rc As RectangleF) As clsLayoutField
        Dim fld As New clsLayoutField(lab, typ, sub_type)
        fld.Location = rc.Location
        fld.Size = rc.Size
        ' Fields always go onto the layout layer of face 0.
        lab.Label(0)(clsLabel.enLayer.Layout).Fields.Add(fld)
        Return fld
    End Function

    ' 円(赤)のブロック dot.LNBX: 保存するフィールドは一度描かれて外接矩形を持つ
    Private Function block_file() As String
        Dim fn As String = Path.Combine(mdir, "dot.LNBX")
        Using tmp As New clsLabel(New SizeF(20, 20), Color.White)
            add(tmp, clsLayoutField.enFieldType.Shape, clsLayoutField.enFieldShapeType.CircleFill, New RectangleF(5, 5, 10, 10)).FillColor = Color.Red
            Using ctl As New ctlLayout(tmp, 0, New SizeF(DPI, DPI))
                ctl.LayoutMakePrintImage(False)
            End Using
            Assert.True(tmp.SaveBlock(fn, tmp.Label(0)(clsLabel.enLayer.Layout).Fields, False))
        End Using
        Return fn
    End Function

    ' 80 x 60 mm、フィールド全種(文字とバーコードは左下が原点)
    Private Function make_label() As clsLabel
        Dim lab As New clsLabel(New SizeF(80, 60), Color.White)
        lab.ErrorMessageEnable = False
        add(lab, clsLayoutField.enFieldType.Text, 0, New RectangleF(2, 12, 36, 10)).ValueString = "ラベル"
        add(lab, clsLayoutField.enFieldType.Barcode, 0, New RectangleF(30, 20, 34, 16)).BarcodeText = "490123456789"
        Dim png As String = Path.Combine(mdir, "cells.png")
        cells(10).Save(png, Imaging.ImageFormat.Png)
        add(lab, clsLayoutField.enFieldType.Image, 0, New RectangleF(2, 16, 20, 5)).ImageFileName = png
        add(lab, clsLayoutField.enFieldType.GridImage, 0, New RectangleF(2, 24, 30, 8)).GridImageFullName = grid_file()
        ' Fields(3) is the grid image field because it is the fourth one added, and the key list
        ' D,C,B,A reverses the cell order.
        lab.Label(0)(clsLabel.enLayer.Layout).Fields(3).GridKey = "D,C,B,A"
        add(lab, clsLayoutField.enFieldType.Shape, clsLayoutField.enFieldShapeType.BoxFill, New RectangleF(42, 24, 20, 10)).FillColor = Color.Blue
        add(lab, clsLayoutField.enFieldType.Rfid, 0, New RectangleF(2, 36, 30, 8)).RfidEPC = "3034257BF400B7800004CB2F"
        add(lab, clsLayoutField.enFieldType.SyntheticSymbol, 0, New RectangleF(42, 36, 30, 12)).SyntheticSymbolText = "0123456789012"
        ' The block field points at the dot.LNBX file built by block_file, which makes eight
        ' fields in all, the count checked after loading.
        add(lab, clsLayoutField.enFieldType.Block, 0, New RectangleF(2, 48, 10, 10)).BlockFullName = block_file()
        Return lab
    End Function

    Private Shared Function xml(ByVal lab As clsLabel) As String
        Using sw As New StringWriter
            ' Serializing the whole label to XML gives a text fingerprint, and two labels count as
            ' equal when their XML matches.
            Dim ser As New Xml.Serialization.XmlSerializer(GetType(clsLabel))
            ser.Serialize(sw, lab)
            Return sw.ToString
        End Using
    End Function

    Private Function draw(ByVal lab As clsLabel, ByVal name As String) As Bitmap
        Dim fn As String = Path.Combine(mdir, name & ".png")
        Using ctl As New ctlLayout(lab, 0, New SizeF(DPI, DPI))
            Assert.True(ctl.LayoutThumbnail(fn))
        End Using
        ' A Bitmap built from a file keeps that file locked until it is disposed, so callers
        ' dispose it before Dispose deletes mdir.
        Return New Bitmap(fn)
    End Function

    ' mm の矩形の中で背景(白)でない画素の数
    Private Shared Function inked(ByVal bmp As Bitmap, ByVal rc As RectangleF) As Integer
        Dim n As Integer = 0
        ' The mm rectangle is converted to pixels and clamped to the bitmap, with right and bottom
        ' exclusive: 0,0,80,60 mm covers x 0 to 629 and y 0 to 471.
        For x As Integer = Math.Max(0, CInt(rc.Left * DPI / 25.4F)) To Math.Min(bmp.Width, CInt(rc.Right * DPI / 25.4F)) - 1
            For y As Integer = Math.Max(0, CInt(rc.Top * DPI / 25.4F)) To Math.Min(bmp.Height, CInt(rc.Bottom * DPI / 25.4F)) - 1
                Dim c As Color = bmp.GetPixel(x, y)
                ' A pixel counts as ink when any channel is below 200, so white and very light
                ' colours are not counted.
                If c.R < 200 OrElse c.G < 200 OrElse c.B < 200 Then n += 1
            Next
        Next
        Return n
    End Function

    ' マウスでクリックできるレイアウト表示
    Private Class ClickLayout : Inherits ctlLayout
        Sub New(ByVal lab As clsLabel)
            MyBase.New(lab, 0, New SizeF(DPI, DPI))
        End Sub
        Sub Click(ByVal mm As PointF)
            ' The mm position is converted with the same DPI given to the base constructor, so the
            ' press lands on the pixel where that point was drawn.
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, CInt(mm.X * DPI / 25.4F), CInt(mm.Y * DPI / 25.4F), 0))
        End Sub
    End Class

    Private Shared Function px(ByVal bmp As Bitmap, ByVal x As Single, ByVal y As Single) As Color
        Return bmp.GetPixel(CInt(x * DPI / 25.4F), CInt(y * DPI / 25.4F))
    End Function

    <Fact> Public Sub PatternWithEveryFieldKindSavedAsLnaAndLnaxLoadsBackEqual()
        Using lab As clsLabel = make_label()
            ' Both the binary and the XML pattern format must round-trip to identical XML.
            For Each ext As String In {".LNA", ".LNAX"}
                Dim fn As String = Path.Combine(mdir, "all" & ext)
                Assert.True(lab.SaveAll(fn))
                Using back As New clsLabel
                    Assert.True(back.LoadAll(fn))
                    Assert.Equal(8, back.Label(0)(clsLabel.enLayer.Layout).Fields.Count)
                    Assert.Equal(xml(lab), xml(back))
                End Using
            Next
            Dim lnax As String = Path.Combine(mdir, "all.LNAX")
            Assert.True(lab.Thumbnail(lnax))
            Dim th() As String = clsLabel.ThumbnailFiles(lnax)
            Assert.Equal(1, th.Length)
            Using bmp As New Bitmap(th(0))
                ' The thumbnail is expected to be about 630 px wide, with 2 px of slack for
                ' rounding.
                Assert.InRange(bmp.Width, 628, 632)
            End Using
        End Using
    End Sub

    ' 各フィールドはその外接矩形(線の太さと丸めの分を含む)の中に描かれ、外には何も描かれない
    <Fact> Public Sub FaceDrawsEveryField()
        Using lab As clsLabel = make_label(), bmp As Bitmap = draw(lab, "face")
            ' Starts from all the ink on the face and subtracts the ink inside each field's
            ' slightly inflated rectangle. A zero result means nothing was drawn outside the
            ' fields. This relies on the rectangles not overlapping, since an overlap would
            ' subtract ink twice.
            Dim total As Integer = inked(bmp, New RectangleF(0, 0, 80, 60))
            For Each fld As clsLayoutField In lab.Label(0)(clsLabel.enLayer.Layout).Fields
                Dim rc As RectangleF = fld.AreaOutsideMM
                ' Each field must leave more than 50 inked pixels inside its own rectangle, and
                ' the failure message names its type and rectangle.
                Assert.True(inked(bmp, rc) > 50, fld.Type.ToString & " " & rc.ToString)
                rc.Inflate(0.3F, 0.3F)
                total -= inked(bmp, rc)
            Next
            Assert.Equal(0, total)
        End Using
    End Sub
    ' クリックした点にあるフィールドが選ばれ、何もない点では選択が外れる
    <Fact> Public Sub ClickSelectsTheFieldUnderThePoint()
        Using lab As clsLabel = make_label(), ctl As New ClickLayout(lab)
            ctl.CreateControl()
            ' Drawing once before clicking gives each field the bounding rectangle read below.
            ctl.LayoutMakePrintImage(False)
            Dim flds As List(Of clsLayoutField) = lab.Label(0)(clsLabel.enLayer.Layout).Fields
            For Each fld As clsLayoutField In flds
                Dim rc As RectangleF = fld.AreaOutsideMM
                ' A Shape is hit 0.2 mm inside its left edge and every other field at its centre.
                ' Each click must leave exactly that one field selected.
                ctl.Click(New PointF(rc.X + If(fld.Type = clsLayoutField.enFieldType.Shape, 0.2F, rc.Width / 2), rc.Y + rc.Height / 2))
                Assert.Equal({fld}, flds.Where(Function(f) f.SelectFlag).ToArray)
            Next
            ' The point 75,55 mm lies right of every field's nominal rectangle, since the widest
            ' reaches x 72, so clicking there clears the selection.
            ctl.Click(New PointF(75, 55))
            Assert.Empty(flds.Where(Function(f) f.SelectFlag))
        End Using
    End Sub

    ' 元に戻すと編集の前の状態になる
    <Fact> Public Sub UndoRestoresTheStateBeforeTheEdit()
        Using lab As clsLabel = make_label()
            Dim before As String = xml(lab)
            ' The first call records the unedited state, and the second call after the edits
            ' records the changed state. One LoadForUndo then returns to the first state, and
            ' nothing further is left to undo.
            Assert.True(lab.SaveForUndo(True, 10))
            With lab.Label(0)(clsLabel.enLayer.Layout)
                .Fields(0).ValueString = "変更"
                .Fields(4).Location = New PointF(50, 50)
                ' The removal comes after Fields(4) is moved, so index 4 still means the blue box.
                .Fields.RemoveAt(1)
            End With
            Assert.True(lab.SaveForUndo())
            Assert.True(lab.LoadForUndo())
            Assert.Equal(before, xml(lab))
            Assert.Equal("ラベル", lab.Label(0)(clsLabel.enLayer.Layout).Fields(0).ValueString)
            Assert.False(lab.CanUndo())
        End Using
    End Sub

    ' 文字と図形をブロックに保存し(.LNB/.LNBX)、ブロックとして開き、ブロックフィールドが描く
    <Fact> Public Sub BlockSavedLoadedAndDrawnByABlockField()
        Using lab As clsLabel = make_label()
            ' Drawing once gives the fields the outside rectangles used for org and by SaveBlock.
            draw(lab, "source").Dispose()
            Dim flds As List(Of clsLayoutField) = lab.Label(0)(clsLabel.enLayer.Layout).Fields
            ' The expected field position below implies that the block's origin is the top-left of
            ' the text field's drawn rectangle.
            Dim org As PointF = flds(0).AreaOutsideMM.Location
            For Each ext As String In {".LNB", ".LNBX"}
                Dim fn As String = Path.Combine(mdir, "blk" & ext)
                Assert.True(lab.SaveBlock(fn, New List(Of clsLayoutField) From {flds(0), flds(4)}, False))
                Using blk As New clsLabel(New SizeF(80, 60), Color.White)
                    Assert.True(blk.LoadBlock(fn))
                    ' The loaded block's size is the union of the two saved fields' outside
                    ' rectangles.
                    Assert.Equal(RectangleF.Union(flds(0).AreaOutsideMM, flds(4).AreaOutsideMM).Size, blk.LabelInfo.Size)
                    Assert.Equal(New PointF(42 - org.X, 24 - org.Y), blk.Label(0)(clsLabel.enLayer.Layout).Fields(1).Location)
                End Using
                Using pat As New clsLabel(New SizeF(80, 60), Color.White)
                    add(pat, clsLayoutField.enFieldType.Block, 0, New RectangleF(5, 5, 0, 0)).BlockFullName = fn
                    Using bmp As Bitmap = draw(pat, "block")
                        ' The blue box's centre sits at 52,29 mm in the source. It is shifted by
                        ' -org and by the block field's 5,5 mm position, so that pixel must be
                        ' blue.
                        Assert.Equal(Color.Blue.ToArgb, px(bmp, 5 + 52 - org.X, 5 + 29 - org.Y).ToArgb)
                        Assert.True(inked(bmp, New RectangleF(5, 5, 13, 6)) > 50)
                        ' In source coordinates this area starts at y 22 mm and spans about 30 mm
                        ' right of the text's left edge, where the grid image, RFID and block
                        ' fields sat. Finding no ink there shows that only the two chosen fields
                        ' were saved.
                        Assert.Equal(0, inked(bmp, New RectangleF(5, 5 + 22 - org.Y, 30, 30)))
                    End Using
                End Using
            Next
        End Using
    End Sub

    ' 画像リストフィールドはキーの画像を順に並べる: 組画像(.LNGX)、グループ画像(.LNIX)、洗濯絵文字(.LNCX)
    <Fact> Public Sub ImageGridFieldsShowTheCellsTheirKeysName()
        Dim grp As String = Path.Combine(mdir, "group.LNIX")
        Using gi As New clsGroupImage, bmp As Bitmap = cells(10)
            For i As Integer = 0 To 1
                ' cells(10) is 40 by 10 px, so the clips at x 0 and x 20 are the red and blue
                ' squares, labelled r and b in group g.
                Dim itm As New clsGroupImage.clsGroupImageItem(bmp.Clone(New Rectangle(i * 20, 0, 10, 10), bmp.PixelFormat))
                itm.Group = "g" : itm.Label = {"r", "b"}(i)
                gi.GroupItemUpdate(itm)
            Next
            Assert.True(gi.Save(grp))
        End Using
        Dim care As String = Path.Combine(mdir, "care.LNCX")
        Using cf As New clsCareFontImage
            cf.CareFontName = "DejaVu Sans"
            ' The indexer turns 33 into the key 033, which is the form used in GridKey below.
            Assert.Equal("033", cf(33))
            Assert.True(cf.Save(care))
        End Using
        Using lab As New clsLabel(New SizeF(80, 60), Color.White)
            lab.ErrorMessageEnable = False
            add(lab, clsLayoutField.enFieldType.GridImage, 0, New RectangleF(2, 2, 0, 0)).GridImageFullName = grid_file()
            add(lab, clsLayoutField.enFieldType.GridImage, 0, New RectangleF(2, 10, 0, 0)).GridImageFullName = grp
            add(lab, clsLayoutField.enFieldType.GridImage, 0, New RectangleF(2, 30, 0, 0)).GridImageFullName = care
            With lab.Label(0)(clsLabel.enLayer.Layout)
                .Fields(0).GridKey = "D,C,B,A"
                ' The group and keys are given in upper case while the group image saved g, r and
                ' b. The blue and red pixels checked below show the lookup still matches.
                .Fields(1).GridGroupName = "G"
                .Fields(1).GridKey = "B,R"
                ' The empty middle key leaves a blank cell: the second 12 mm cell must hold no
                ' ink, and the first and third cells must hold equal ink.
                .Fields(2).GridKey = "033,,033"
            End With
            Using bmp As Bitmap = draw(lab, "grids")
                ' 組画像のセルは 20 ドット / 100 DPI = 5.1mm
                For i As Integer = 0 To 3
                    ' The field starts at x 2 mm, so x = 4.5 + 5.1i samples cell i about 2.5 mm
                    ' in. D,C,B,A then reads black, blue, lime and red.
                    Assert.Equal({Color.Black, Color.Blue, Color.Lime, Color.Red}(i).ToArgb, px(bmp, 4.5F + i * 5.1F, 4.5F).ToArgb)
                Next
                ' グループ画像と洗濯絵文字のセルは 12mm
                Assert.Equal(Color.Blue.ToArgb, px(bmp, 8, 16).ToArgb)
                Assert.Equal(Color.Red.ToArgb, px(bmp, 20, 16).ToArgb)
                Assert.True(inked(bmp, New RectangleF(2, 30, 12, 12)) > 50)
                Assert.Equal(0, inked(bmp, New RectangleF(14, 30, 12, 12)))
                Assert.Equal(inked(bmp, New RectangleF(2, 30, 12, 12)), inked(bmp, New RectangleF(26, 30, 12, 12)))
            End Using
        End Using
    End Sub
End Class
