<Collection("clsLabel")>
Public Class WingsTests
    Implements IDisposable
    ' CmmPrinter.JPP の機種ヘッダー(clsPrinterCmmDef.stPrtDef と同じ並び)
    Private Structure PrtDefHead
        Dim Version As Short
        Dim PrtName As String
        Dim PrtTypeId As Short
        Dim PrtDpi As Short
        Dim PrtDpi2 As Short
        Dim PrtPaperWidth As Short
        Dim PrtPaperHeight As Short
        <VBFixedArray(2)> Dim PrtAreaX() As Short
        <VBFixedArray(2)> Dim PrtAreaY() As Short
        Dim PrtVersion As String
        Dim PrtRemark As String
        Dim PrtFieldMax As Short
        Dim PrtFlagCenter As Byte
        Dim PrtFlagResv As Byte
        Dim PrtFieldDigit As Short
        Dim PrtFieldNoType As Short
        Dim PrtHeadType As Short
        <VBFixedArray(4)> Dim PrtResvN1() As Short
        <VBFixedArray(4)> Dim PrtResvS1() As String
        Dim PrtNameE As String
        <VBFixedArray(31)> Dim PrtOption1() As Short
        <VBFixedArray(31)> Dim PrtOption2() As Short
        Dim PrtCharCount As Short
        Dim PrtBarCount As Short
        <VBFixedArray(7)> Dim PrtResvCount() As Short
    End Structure

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    Public Sub New()
        TestSettings.EnsureLoaded()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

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

    ' VP-3000(12) に JAN('6') だけを持つ機種定義。プログラムのフォルダーに無いときだけ書く
    Private Shared Function WritePrinterDef() As String
        Dim fn As String = Path.Combine(Path.GetDirectoryName(GetType(clsLabel).Assembly.Location), "CmmPrinter.JPP")
        If File.Exists(fn) Then Return Nothing
        Dim hd As New PrtDefHead With {.Version = 21315, .PrtName = "VP-3000", .PrtTypeId = 21, .PrtDpi = 305, .PrtPaperWidth = 1000,
            .PrtPaperHeight = 1200, .PrtFieldMax = 128, .PrtFieldDigit = 32, .PrtNameE = "VP-3000(12)", .PrtBarCount = 1}
        ReDim hd.PrtAreaX(2), hd.PrtAreaY(2), hd.PrtResvN1(4), hd.PrtResvS1(4), hd.PrtOption1(31), hd.PrtOption2(31), hd.PrtResvCount(7)
        Dim bar As New clsPrinterCmmDef.stPrtDefBar
        bar.Initialize()
        bar.BarName = "JAN"
        bar.BarTypeCode = "6"
        bar.BarDigit = 13
        bar.BarAtrJan = 1
        Dim ff As Integer = FreeFile()
        FileOpen(ff, fn, OpenMode.Binary, OpenAccess.Write)
        FilePut(ff, hd)
        FilePut(ff, bar)
        FileClose(ff)
        Return fn
    End Function

    <Fact>
    Public Sub LayoutBecomesPattern()
        Dim jpw As String = Path.Combine(dir, "SAMPLE.JPW")
        Dim lna As String = Path.Combine(dir, "SAMPLE.LNAX")
        Dim info As New Wings.clsWingsLabel.T_LABEL_INFO
        info.Initialize()
        info.Printer = "VP-3000"
        info.Width = 500
        info.Height = 300
        Dim bar = NewField(2, Wings.clsWingsLabel.enFieldTypeId.FLD_TYPE_BAR, 150, 200, "4901234567894")
        bar.SubType1 = Asc("6"c)
        bar.SubType2 = Asc("4"c)
        Dim dat As New Wings.clsWingsLabel.T_LABEL_DATA
        dat.Initialize()
        Dim map As New Wings.clsWingsLabel.T_LABEL_MAP
        map.Initialize()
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
        Dim jpp As String = WritePrinterDef()
        Try
            Assert.True(New Wings.clsWingsLabel().LabelToLuna(jpw, lna))
        Finally
            If jpp IsNot Nothing Then File.Delete(jpp)
        End Try
        Using label As New clsLabel()
            Assert.True(label.LoadAll(lna))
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
        FilePut(fno, CShort(2))
        FilePut(fno, TextField(1, 0, 0, "X1"))
        FilePut(fno, TextField(2, 100, 100, "Y2"))
        FileClose(fno)
        Assert.True(New Wings.clsWingsLabel().BlockToLuna(jpb, lnb))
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
            Assert.Equal(New String() {"CAT", "DOG"}, gi.Labels("WINGS"))
            Assert.Equal(8, gi.Item(1).Width)
        End Using
    End Sub
End Class
