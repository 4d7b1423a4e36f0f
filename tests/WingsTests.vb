''' <summary>
''' Writes small Wings label, block and image-group files with FilePut, converts each through
''' Wings.clsWingsLabel or Wings.clsWingsFile into the program's own pattern, block or group-image
''' file, and loads the result to check sizes, field kinds, texts and positions. Each test works in
''' its own temporary folder, made in the constructor and deleted in Dispose.
''' </summary>
Public Class WingsTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    Public Sub New()
        TestSettings.EnsureLoaded()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' All fields share a 30 × 50 size, with Area1 ending 300 to the right of and 100 below the
    ''' position.
    ''' </summary>
    Private Shared Function NewField(no As Short, typ As Wings.clsWingsLabel.enFieldTypeId, x As Short, y As Short, text As String) As Wings.clsWingsLabel.T_LABEL_FIELD
        Dim f As New Wings.clsWingsLabel.T_LABEL_FIELD
        f.Initialize()
        f.FieldNo = no
        f.TypeId = typ
        f.PosX = x
        f.PosY = y
        f.SizeW = 30
        f.SizeH = 50
        f.FieldString = text
        f.Area1.rctRight = x + 300
        f.Area1.rctBottom = y + 100
        Return f
    End Function

    Private Shared Function TextField(no As Short, x As Short, y As Short, text As String) As Wings.clsWingsLabel.T_LABEL_FIELD
        Dim f = NewField(no, Wings.clsWingsLabel.enFieldTypeId.FLD_TYPE_TTF, x, y, text)
        f.SubStr3 = "Arial"
        Return f
    End Function


    <Fact>
    Public Sub LayoutBecomesPattern()
        Dim jpw As String = Path.Combine(dir, "SAMPLE.JPW")
        Dim lna As String = Path.Combine(dir, "SAMPLE.LNAX")
        Dim info As New Wings.clsWingsLabel.T_LABEL_INFO
        info.Initialize()
        info.Printer = "VP-3000W"
        ' 500 × 300 becomes a 50 × 30 mm label below; the same divide-by-10 takes the text at
        ' (100, 50) to (10, 5) and the barcode at (150, 200) to (15, 20).
        info.Width = 500
        info.Height = 300
        Dim bar = NewField(2, Wings.clsWingsLabel.enFieldTypeId.FLD_TYPE_BAR, 150, 200, "4901234567894")
        bar.SubType1 = Asc("6"c)
        bar.SubType2 = Asc("4"c)
        Dim dat As New Wings.clsWingsLabel.T_LABEL_DATA
        dat.Initialize()
        Dim map As New Wings.clsWingsLabel.T_LABEL_MAP
        map.Initialize()
        ' Records go in this order with no separators: two header shorts, the info record, a field
        ' count and the fields, then a count and one data record, then a count and one map record.
        Dim fno As Integer = FreeFile()
        FileOpen(fno, jpw, OpenMode.Binary, OpenAccess.Write)
        FilePut(fno, CShort(19024))
        FilePut(fno, CShort(256))
        FilePut(fno, info)
        FilePut(fno, CShort(2))
        FilePut(fno, TextField(1, 100, 50, "ABC"))
        FilePut(fno, bar)
        FilePut(fno, CShort(1))
        FilePut(fno, dat)
        FilePut(fno, CShort(1))
        FilePut(fno, map)
        FileClose(fno)
        ' LabelToLuna turns the .JPW into the .LNAX pattern that LoadAll reads back.
        Assert.True(New Wings.clsWingsLabel().LabelToLuna(jpw, lna))
        Using label As New clsLabel()
            Assert.True(label.LoadAll(lna))
            Assert.Equal(New Drawing.SizeF(50, 30), label(0).Size)
            Dim flds = label(0)(clsLabel.enLayer.Layout).Fields
            Assert.Equal(2, flds.Count)
            Assert.Equal(clsLayoutField.enFieldType.Text, flds(0).Type)
            Assert.Equal("ABC", flds(0).Text)
            Assert.Equal(New Drawing.PointF(10, 5), flds(0).Location)
            Assert.Equal(clsLayoutField.enFieldType.Barcode, flds(1).Type)
            Assert.Equal(clsLayoutField.enFieldBarcodeType.JAN, flds(1).BarcodeType)
            Assert.Equal("4901234567894", flds(1).BarcodeText)
            Assert.Equal(New Drawing.PointF(15, 20), flds(1).Location)
        End Using
    End Sub

    <Fact>
    Public Sub BlockBecomesBlockFile()
        Dim jpb As String = Path.Combine(dir, "PART.JPB")
        Dim lnb As String = Path.Combine(dir, "PART.LNBX")
        Dim fno As Integer = FreeFile()
        FileOpen(fno, jpb, OpenMode.Binary, OpenAccess.Write)
        FilePut(fno, CShort(22337))
        FilePut(fno, CShort(256))
        ' A block file has no info record: the field count follows the two header shorts.
        FilePut(fno, CShort(2))
        FilePut(fno, TextField(1, 0, 0, "X1"))
        FilePut(fno, TextField(2, 100, 100, "Y2"))
        FileClose(fno)
        Assert.True(New Wings.clsWingsLabel().BlockToLuna(jpb, lnb))
        ' The block is loaded into an existing 50 × 30 mm label; the field at (100, 100) lands at
        ' (10, 10) and the texts keep their order.
        Using label As New clsLabel(New Drawing.SizeF(50, 30), Drawing.Color.White, 1)
            Assert.True(label.LoadBlock(lnb))
            Dim flds = label(0)(clsLabel.enLayer.Layout).Fields
            Assert.Equal(New String() {"X1", "Y2"}, flds.Select(Function(f) f.Text).ToArray())
            Assert.Equal(New Drawing.PointF(10, 10), flds(1).Location)
        End Using
    End Sub

    <Fact>
    Public Sub ImageGroupBecomesGroupImage()
        For Each nm As String In New String() {"cat.bmp", "dog.bmp"}
            Using bmp As New Drawing.Bitmap(8, 8)
                bmp.Save(Path.Combine(dir, nm), Drawing.Imaging.ImageFormat.Bmp)
            End Using
        Next
        ' Two records name the images and give paths relative to the folder the group is loaded
        ' from.
        Dim grp As New Wings.clsWingsLabel.T_IMAGE_GROUP With {.ImageVersion = "1.0", .ImageCount = 2}
        grp.ImageRecord = {New Wings.clsWingsLabel.T_IMAGE_RECORD With {.ImgName = "_CAT", .ImgPath = "cat.bmp"},
                           New Wings.clsWingsLabel.T_IMAGE_RECORD With {.ImgName = "_DOG", .ImgPath = "dog.bmp"}}
        Dim jpe As String = Path.Combine(dir, "PETS.JPE")
        Dim fno As Integer = FreeFile()
        FileOpen(fno, jpe, OpenMode.Binary, OpenAccess.Write)
        FilePut(fno, grp)
        FileClose(fno)
        Assert.True(Wings.clsWingsFile.ImageGroupToLuna(jpe, Path.Combine(dir, "PETS.LNIX")))
        Using gi As New clsGroupImage()
            Assert.True(gi.Load(dir, "PETS"))
            ' Names come back without the leading underscore, listed under the WINGS key.
            Assert.Equal(New String() {"CAT", "DOG"}, gi.Labels("WINGS"))
            Assert.Equal(8, gi.Item(1).Width)
        End Using
    End Sub
End Class
