Imports System.Drawing
Imports System.Windows.Forms

' パターン: フィールド全種の保存と読み込み、面の描画、選択、元に戻す、ブロック、画像リスト
Public Class LabelModelTests : Implements IDisposable
    Private ReadOnly mdir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private Const DPI As Single = 200

    Public Sub New()
        TestSettings.EnsureLoaded()
        Directory.CreateDirectory(mdir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        clsImageList.ImageListCacheClear()
        Directory.Delete(mdir, True)
    End Sub

    ' 4 x 1 セル(赤、緑、青、黒)の画像
    Private Shared Function cells(ByVal w As Integer) As Bitmap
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
        lab.Label(0)(clsLabel.enLayer.Layout).Fields(3).GridKey = "D,C,B,A"
        add(lab, clsLayoutField.enFieldType.Shape, clsLayoutField.enFieldShapeType.BoxFill, New RectangleF(42, 24, 20, 10)).FillColor = Color.Blue
        add(lab, clsLayoutField.enFieldType.Rfid, 0, New RectangleF(2, 36, 30, 8)).RfidEPC = "3034257BF400B7800004CB2F"
        add(lab, clsLayoutField.enFieldType.SyntheticSymbol, 0, New RectangleF(42, 36, 30, 12)).SyntheticSymbolText = "0123456789012"
        add(lab, clsLayoutField.enFieldType.Block, 0, New RectangleF(2, 48, 10, 10)).BlockFullName = block_file()
        Return lab
    End Function

    Private Shared Function xml(ByVal lab As clsLabel) As String
        Using sw As New StringWriter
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
        File.Copy(fn, Path.Combine("/tmp", name & ".png"), True)
        Return New Bitmap(fn)
    End Function

    ' mm の矩形の中で背景(白)でない画素の数
    Private Shared Function inked(ByVal bmp As Bitmap, ByVal rc As RectangleF) As Integer
        Dim n As Integer = 0
        For x As Integer = Math.Max(0, CInt(rc.Left * DPI / 25.4F)) To Math.Min(bmp.Width, CInt(rc.Right * DPI / 25.4F)) - 1
            For y As Integer = Math.Max(0, CInt(rc.Top * DPI / 25.4F)) To Math.Min(bmp.Height, CInt(rc.Bottom * DPI / 25.4F)) - 1
                Dim c As Color = bmp.GetPixel(x, y)
                If c.R < 200 OrElse c.G < 200 OrElse c.B < 200 Then n += 1
            Next
        Next
        Return n
    End Function

    <Fact> Public Sub PatternWithEveryFieldKindSavedAsLnaAndLnaxLoadsBackEqual()
        Using lab As clsLabel = make_label()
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
                Assert.InRange(bmp.Width, 628, 632)
            End Using
        End Using
    End Sub

    ' 各フィールドはその外接矩形(線の太さと丸めの分を含む)の中に描かれ、外には何も描かれない
    <Fact> Public Sub FaceDrawsEveryField()
        Using lab As clsLabel = make_label(), bmp As Bitmap = draw(lab, "face")
            Dim total As Integer = inked(bmp, New RectangleF(0, 0, 80, 60))
            For Each fld As clsLayoutField In lab.Label(0)(clsLabel.enLayer.Layout).Fields
                Dim rc As RectangleF = fld.AreaOutsideMM
                Assert.True(inked(bmp, rc) > 50, fld.Type.ToString & " " & rc.ToString)
                rc.Inflate(0.3F, 0.3F)
                total -= inked(bmp, rc)
            Next
            Assert.Equal(0, total)
        End Using
    End Sub
End Class
