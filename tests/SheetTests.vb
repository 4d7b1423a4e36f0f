Imports System.Drawing
Imports System.Drawing.Imaging

' 版: 設定の保存と読み込み、割付、画像出力、差込
<Collection("clsLabel")>
Public Class SheetTests : Implements IDisposable
    ''' <summary>
    ''' A fresh temporary folder per test instance holds the pattern file and CSVs; Dispose removes
    ''' it with its contents.
    ''' </summary>
    Private ReadOnly mdir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    Public Sub New()
        TestSettings.EnsureLoaded()
        Directory.CreateDirectory(mdir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mdir, True)
    End Sub

    ' 30 x 20 mm、背景赤のパターン(差込項目 name のテキスト)
    Private Function make_pattern() As String
        ' The pattern is saved to a file because the sheet takes it by path through LabelFullName;
        ' the label itself is disposed once written.
        Dim fn As String = Path.Combine(mdir, "tag.LNAX")
        Using lab As New clsLabel(New SizeF(30, 20), Color.Red, 1)
            Dim txt As New clsLayoutField(lab, clsLayoutField.enFieldType.Text, 0)
            txt.ValueString = "見本"
            txt.Location = New PointF(2, 5)
            txt.Size = New SizeF(26, 10)
            txt.ImportItemName = "name"
            lab.Label(0)(clsLabel.enLayer.Layout).Fields.Add(txt)
            Assert.True(lab.SaveAll(fn))
        End Using
        Return fn
    End Function

    ' A4、余白10mm、横間隔2mm、縦間隔3mm
    Private Function make_sheet(Optional ByVal dpi As Single = 300) As clsHanSheet
        Dim sh As New clsHanSheet(dpi)
        With sh.HanInfo
            .LabelFullName = make_pattern()
            ' The rectangle holds four 10 mm margins, not a position and size: the counts below
            ' use 210 − 20 = 190 mm across and 297 − 20 = 277 mm down.
            .Margine = New RectangleF(10, 10, 10, 10)
            ' Both Auto flags off make the fixed margins and gaps apply, while RowColAuto leaves
            ' HanLayout to fit as many rows and columns as will go.
            .MargineAuto = False
            .RowColAuto = True
            .GapAuto = False
            .ColGap = 2
            .RowGap = 3
            .ImportFileCodePage = 65001
        End With
        Return sh
    End Function

    Private Function make_csv(ByVal text As String) As String
        Dim fn As String = Path.Combine(mdir, "data.csv")
        ' UTF8Encoding(False) writes no byte order mark; make_sheet reads the CSV with code page
        ' 65001.
        File.WriteAllText(fn, text, New System.Text.UTF8Encoding(False))
        Return fn
    End Function

    Private Shared Function xml(ByVal info As clsHanSheet.clsHanSheetInfo) As String
        Using sw As New StringWriter
            Dim ser As New Xml.Serialization.XmlSerializer(GetType(clsHanSheet.clsHanSheetInfo))
            ser.Serialize(sw, info)
            Return sw.ToString
        End Using
    End Function

    <Fact> Public Sub SheetSettingsSavedAsLnhxLoadBackEqual()
        Dim sh As New clsHanSheet(300)
        ' Enums, numbers, strings, a colour and booleans are all set, so the XML comparison at the
        ' end covers many kinds of member.
        With sh.HanInfo
            .SizeCode = clsPaper.enSize.A3
            .Direction = clsPaper.enDirection.Horizontal
            .RowColAuto = False
            .Col = 3
            .Row = 4
            .ColGap = 1.5F
            .CenterRowGap = 4
            .MargineLeft = 7
            .MargineBottom = 12
            .MapDirectionFace2 = clsHanSheet.clsHanSheetInfo.enHanMapDirection.Dir3
            .LabelPrintFace2 = 0
            .LabelTitleFace = 1
            .LabelMirrorFace1 = clsHanSheet.clsHanSheetInfo.enHanLabelMirror.Mirror1
            .HanStyle = clsHanSheet.clsHanSheetInfo.enHanStyle.Pattern20
            .ImportFile = "データ.csv"
            .ImportFieldFaceName2 = "裏面"
            .HeaderStyle = clsHanSheet.clsHanSheetInfo.enHeaderStyle.Style1
            .HeaderColor = Color.Blue
            .TrimMarkType = clsHanSheet.clsHanSheetInfo.enHanTrimMark.Type31
            .TiffBW = True
            .PrinterCopies = 3
        End With
        Dim fn As String = Path.Combine(mdir, "sheet.LNHX")
        Assert.True(sh.SaveAll(fn))
        Assert.Equal(CByte(&H1F), File.ReadAllBytes(fn)(0))
        ' The reading sheet is built at 96 dpi rather than 300, yet its HanInfo must serialize the
        ' same after LoadAll, which also records the path it read in HanFile.
        Dim back As New clsHanSheet(96)
        Assert.True(back.LoadAll(fn))
        Assert.Equal(fn, back.HanInfo.HanFile)
        Assert.Equal(4, back.HanInfo.Row)
        Assert.Equal(clsHanSheet.clsHanSheetInfo.enHanMapDirection.Dir3, back.HanInfo.MapDirectionFace2)
        ' A3 laid Horizontal reports 420 × 297 mm, the long side across.
        Assert.Equal(New SizeF(420, 297), back.HanInfo.SizeInfo.Size)
        Assert.Equal(xml(sh.HanInfo), xml(back.HanInfo))
    End Sub

    <Fact> Public Sub PatternsFillA4WithinMarginsAndGaps()
        Dim sh As clsHanSheet = make_sheet()
        sh.HanLayout()
        ' 横: 5*30+4*2=158 < 190 (6個では190)、縦: 12*20+11*3=273 < 277
        Assert.Equal(New Size(5, 12), sh.LayoutMaxCount())
        ' 5 columns by 12 rows give 60 patterns on one face.
        Assert.Equal(60, sh.HanLabelCount())
        ' 254dpi は 10px/mm: 列 c の左端は (10+32c)mm、行 r の上端は (10+23r)mm
        Using img As Bitmap = CType(sh.MakePreview(0, Nothing, 254), Bitmap)
            img.Save(Path.Combine(Path.GetTempPath(), "sheet_a4_preview.png"), ImageFormat.Png)
            For c As Integer = 0 To 4
                For r As Integer = 0 To 11
                    ' The pitch is pattern plus gap, 30 + 2 = 32 mm across and 20 + 3 = 23 mm
                    ' down, at 10 px per mm.
                    Dim x As Integer = (10 + 32 * c) * 10, y As Integer = (10 + 23 * r) * 10
                    ' 5 px inside the top-left and bottom-right corners must be red; 31 mm across
                    ' lies in the 2 mm column gap and 21.5 mm down in the 3 mm row gap, so both
                    ' are white.
                    Assert.Equal(Color.Red.ToArgb, img.GetPixel(x + 5, y + 5).ToArgb)
                    Assert.Equal(Color.Red.ToArgb, img.GetPixel(x + 295, y + 195).ToArgb)
                    Assert.Equal(Color.White.ToArgb, img.GetPixel(x + 310, y + 100).ToArgb)
                    Assert.Equal(Color.White.ToArgb, img.GetPixel(x + 150, y + 215).ToArgb)
                Next
            Next
            ' (95, 95) is 9.5 mm in from both edges, inside the 10 mm margin.
            Assert.Equal(Color.White.ToArgb, img.GetPixel(95, 95).ToArgb)
        End Using
        ' 中央マーク(十字、長さ4mm)は用紙端から 4+5mm、用紙幅 210mm の中央
        With sh.HanInfo
            .TrimCenter = clsHanSheet.clsHanSheetInfo.enHanCenterTrim.Plus
            .TrimLineLength = 4
            .TrimCenterOffset = 5
        End With
        Using img As Bitmap = CType(sh.MakePreview(0, Nothing, 254), Bitmap)
            ' 105 mm, half of 210, is pixel 1050: (1040, 90) lies on the cross's horizontal arm
            ' and (1050, 80) on its vertical arm, and a red value under 128 counts as drawn.
            Assert.True(img.GetPixel(1040, 90).R < 128)
            Assert.True(img.GetPixel(1050, 80).R < 128)
        End Using
    End Sub

    <Fact> Public Sub OutputImageWritesBmpPagesAndMultiPageTiff()
        Dim sh As clsHanSheet = make_sheet()
        With sh.HanInfo
            .Dpi = New SizeF(100, 100)
            .HanStyle = clsHanSheet.clsHanSheetInfo.enHanStyle.Pattern10
            .ImportFile = make_csv("name,count" & vbCrLf & "りんご,1" & vbCrLf & "みかん,1" & vbCrLf)
            .ImageFileName = Path.Combine(mdir, "page.bmp")
            ' Two digits of page number go before the extension, giving page_01.bmp and
            ' page_02.bmp.
            .ImageFileNumberDigit = 2
        End With
        sh.HanLayout()
        Dim written As New List(Of String)
        ' Events with an empty FileName are skipped, so written lists only named files, in the
        ' order raised.
        AddHandler sh.OutputImageEvent, Sub(s, e) If e.FileName.Length > 0 Then written.Add(e.FileName)
        Using map As New clsHanMap(sh)
            Assert.Equal(2, map.PageCount)
            sh.OutputImage(map, New Integer() {0})
            Assert.Equal(New String() {Path.Combine(mdir, "page_01.bmp"), Path.Combine(mdir, "page_02.bmp")}, written.ToArray)
            For Each f As String In written
                Using img As Image = Image.FromFile(f)
                    ' At 100 dpi the 210 mm A4 width is 210 / 25.4 × 100 = 826.8, stored as 827
                    ' px.
                    Assert.Equal(827, img.Width)
                End Using
            Next
            ' 白黒の TIFF をマルチページにまとめる
            With sh.HanInfo
                .ImageFileName = Path.Combine(mdir, "page.tif")
                ' With TiffMultiPage on, both pages go into page.tif itself; the checks after the
                ' map is disposed find no numbered file and two frames.
                .TiffMultiPage = True
                .TiffBW = True
            End With
            sh.OutputImage(map, New Integer() {0})
            ' 鏡像: 1件で埋めた面のどの位置も同じ向き(列 c の左端は (10+32c)mm、254dpi は 10px/mm)
            sh.HanInfo.LabelMirrorFace0 = clsHanSheet.clsHanSheetInfo.enHanLabelMirror.Mirror1
            Using img As Bitmap = CType(sh.MakePreview(0, map, 254), Bitmap)
                For x As Integer = 0 To 299 Step 2
                    For y As Integer = 0 To 199 Step 2
                        ' Each sampled pixel of the first pattern, from 100 px, must match the
                        ' pixel 320 px to the right, one 32 mm pitch later, every second pixel
                        ' over 300 × 200 px.
                        Assert.Equal(img.GetPixel(100 + x, 100 + y).ToArgb, img.GetPixel(420 + x, 100 + y).ToArgb)
                    Next
                Next
            End Using
        End Using
        Assert.False(File.Exists(Path.Combine(mdir, "page_01.tif")))
        Using img As Image = Image.FromFile(Path.Combine(mdir, "page.tif"))
            Assert.Equal(2, img.GetFrameCount(FrameDimension.Page))
        End Using
    End Sub

    <Fact> Public Sub MergePlacesEachRowsCountOnThePages()
        Dim sh As clsHanSheet = make_sheet()
        With sh.HanInfo
            ' A fixed 2 × 2 grid gives 4 places per face, so 3 + 2 + 1 = 6 labels need two pages.
            .RowColAuto = False
            .Col = 2
            .Row = 2
            .HanStyle = clsHanSheet.clsHanSheetInfo.enHanStyle.Pattern20
            .ImportFieldPrintCount = "count"
            .ImportFile = make_csv("name,count" & vbCrLf & "りんご,3" & vbCrLf & "みかん,2" & vbCrLf & "ぶどう,1" & vbCrLf)
        End With
        sh.HanLayout()
        Assert.Equal(4, sh.HanLabelCount())
        ' Rows fill places in order: page 0 gets りんご three times then one みかん, page 1 the second
        ' みかん and ぶどう, leaving places 2 and 3 empty.
        Dim expect As String()() = {New String() {"りんご", "りんご", "りんご", "みかん"}, New String() {"みかん", "ぶどう"}}
        Using map As New clsHanMap(sh), lab As New clsLabel(New SizeF(30, 20), Color.White, 1)
            Assert.Equal(2, map.PageCount)
            For p As Integer = 0 To 1
                map.PageIndex = p
                For i As Integer = 0 To 3
                    map.ItemIndex = i
                    If i < expect(p).Length Then
                        ' LabelImport returns True and fills the name field for a used place,
                        ' False for an empty one.
                        Assert.True(map.LabelImport(lab, 0))
                        Assert.Equal(expect(p)(i), lab.Label(0)(clsLabel.enLayer.Layout).Fields(0).ValueString)
                    Else
                        Assert.False(map.LabelImport(lab, 0))
                    End If
                Next
            Next
            Using img As Image = sh.MakePreview(1, map, 100)
                img.Save(Path.Combine(Path.GetTempPath(), "sheet_merge_page2.png"), ImageFormat.Png)
            End Using
        End Using
        ' a kept row with a count of 0 still takes a face, so it is laid out on a page of its own
        sh.HanInfo.ImportFile = make_csv("name,count" & vbCrLf & "りんご,4" & vbCrLf & "みかん,0" & vbCrLf)
        Using map As New clsHanMap(sh), lab As New clsLabel(New SizeF(30, 20), Color.White, 1)
            ' りんご fills all four places of page 0, so the zero-count みかん opens page 1 at item 0.
            Assert.Equal(2, map.PageCount)
            map.PageIndex = 1
            map.ItemIndex = 0
            Assert.True(map.LabelImport(lab, 0))
            Assert.Equal("みかん", lab.Label(0)(clsLabel.enLayer.Layout).Fields(0).ValueString)
        End Using
    End Sub
End Class
