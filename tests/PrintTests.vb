Imports System.Drawing
Imports System.Windows.Forms

Public Class PrintTests : Implements IDisposable
    ''' <summary>
    ''' Each xUnit test runs on a fresh instance, so every test gets its own temporary folder, made
    ''' in the constructor and removed with everything in it by Dispose.
    ''' </summary>
    Private ReadOnly mdir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    Public Sub New()
        TestSettings.EnsureLoaded()
        Directory.CreateDirectory(mdir)
        ' XDG_CONFIG_HOME is pointed at that folder before SettingLoad, so LunaSetting's user
        ' folder, and any setting a print writes, stays inside mdir.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", mdir)
        LunaSetting.SettingLoad()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mdir, True)
    End Sub

    ' A 60 x 40 mm label with a text field and a JAN barcode (12 digits, check digit added when printed),
    ' and the same barcode again on each further face.
    Private Shared Function make_label(ByVal text As String, Optional ByVal faces As Integer = 1) As clsLabel
        Dim lab As New clsLabel(New SizeF(60, 40), Color.White, faces)
        Dim txt As New clsLayoutField(lab, clsLayoutField.enFieldType.Text, 0)
        txt.ValueString = text
        txt.Location = New PointF(5, 5)
        txt.Size = New SizeF(50, 10)
        txt.ImportItemName = "name"
        Dim bar As New clsLayoutField(lab, clsLayoutField.enFieldType.Barcode, 0)
        bar.BarcodeType = clsLayoutField.enFieldBarcodeType.JAN
        ' Check digit: 4+0+2+4+6+8 = 24 plus 3 × (9+1+3+5+7+9) = 102 gives 126, and 10 − 6 = 4,
        ' the digit the direct-output test looks for.
        bar.BarcodeText = "490123456789"
        bar.BarcodeCmm = "1"
        bar.Location = New PointF(5, 18)
        bar.Size = New SizeF(40, 15)
        lab.Label(0)(clsLabel.enLayer.Layout).Fields.Add(txt)
        ' Only face 0 holds the text field; face 0 takes the barcode object itself and each later
        ' face takes what Duplicate returns.
        For f As Integer = 0 To faces - 1
            lab.Label(f)(clsLabel.enLayer.Layout).Fields.Add(If(f = 0, bar, bar.Duplicate()))
        Next
        lab.PrinterInfo.PrinterName = "PDF"
        lab.PrinterInfo.PrinterProperty = "A4"
        Return lab
    End Function

    ''' <summary>
    ''' XmlSerializer writes the public read/write members, so equal strings mean every serialized
    ''' setting matched.
    ''' </summary>
    Private Shared Function xml(ByVal info As clsLabelPrint.clsLabelPrintInfo) As String
        Using sw As New StringWriter
            Dim ser As New Xml.Serialization.XmlSerializer(GetType(clsLabelPrint.clsLabelPrintInfo))
            ser.Serialize(sw, info)
            Return sw.ToString
        End Using
    End Function

    <Fact> Public Sub PrintToFileThroughPrintDocument()
        Using frm As New Form, lp As New clsLabelPrint
            lp.Label = make_label("ラベル印刷")
            ' The output name ends in .txt, yet the assertion below expects label.PRN in the same
            ' folder.
            lp.Info.OutputFileName = Path.Combine(mdir, "label.txt")
            Dim res As Printing.PrinterResolution = Nothing
            ' res holds the resolution of the last page drawn; if PrintPage never fired it stays
            ' Nothing and res.Kind throws.
            AddHandler lp.Info.Document.PrintPage, Sub(s, e) res = e.PageSettings.PrinterResolution
            Assert.True(lp.DoPrint(frm, 1, Nothing, False))
            Assert.True(New FileInfo(Path.Combine(mdir, "label.PRN")).Length > 0)
            ' drawn at the queue's own resolution (its PPD's 300 dpi), not Mono's placeholder kind (100 dpi)
            Assert.Equal(Printing.PrinterResolutionKind.Custom, res.Kind)
            Assert.Equal(300, res.X)
        End Using
        ' a VP driver: the head enables read from the printer's DEVMODE stay when the paper is assigned
        Using info As New clsPrinterInfo With {.PrinterName = "PDF", .DriverName = "CMM VP-4000"}
            info.PrinterProperty = "A4"
            Assert.False(info.HeadInfo2.HeadEnable)
            info.Devmode = New Byte(503) {}
            info.HeadInfo2.HeadEnable = True
            ' With a 504-byte DEVMODE in place, re-assigning the same paper must keep the
            ' HeadEnable just set.
            info.PrinterProperty = "A4"
            Assert.True(info.HeadInfo2.HeadEnable)
        End Using
    End Sub

    <Fact> Public Sub MergePrintPrintsTheCountOfEachRow()
        Dim csv As String = Path.Combine(mdir, "data.csv")
        ' Counts 2, 1 and 3 give three rows and six labels; WriteAllText writes UTF-8, matching
        ' code page 65001 below.
        File.WriteAllText(csv, "name,count" & vbCrLf & "りんご,2" & vbCrLf & "みかん,1" & vbCrLf & "ぶどう,3" & vbCrLf)
        Using frm As New Form, lp As New clsLabelPrint
            lp.Label = make_label("")
            lp.Info.ImportFile = csv
            lp.Info.ImportFieldPrintCount = "count"
            lp.Info.ImportFileCodePage = 65001
            Dim pages As Integer = 0
            ' Copies is added up over every DoPrint call, so the total reaches 6 only if each row
            ' prints with its own count.
            AddHandler lp.Info.Document.PrintPage, Sub(s, e) pages += e.PageSettings.PrinterSettings.Copies
            Using map As New clsLabelMap(lp)
                Assert.Equal(3, map.PageCount)
                Assert.Equal(6, map.TotalPrintCount)
                For i As Integer = 0 To map.PageCount - 1
                    ' PageIndex chooses the row; LabelImport copies its name into the field whose
                    ' ImportItemName is name, and LabelImportCount and LabelImportFace then carry
                    ' that row's count and face into DoPrint.
                    map.PageIndex = i
                    Assert.True(map.LabelImport(lp.Label, False))
                    lp.Info.OutputFileName = Path.Combine(mdir, "row" & i & ".txt")
                    Assert.True(lp.DoPrint(frm, map.LabelImportCount, map.LabelImportFace, False))
                    Assert.True(New FileInfo(Path.Combine(mdir, "row" & i & ".PRN")).Length > 0)
                Next
                ' The label keeps whatever the last import wrote, so after the loop the text field
                ' holds the third row's name.
                Assert.Equal("ぶどう", lp.Label.Label(0)(clsLabel.enLayer.Layout).Fields(0).ValueString)
            End Using
            Assert.Equal(6, pages)
        End Using
    End Sub

    <Fact> Public Sub PrintSettingsSavedAsLnpxLoadBackEqual()
        Using lp As New clsLabelPrint, back As New clsLabelPrint
            lp.Label = make_label("設定")
            With lp.Info
                .ImportFile = Path.Combine(mdir, "data.csv")
                .ImportFieldPrintCount = "count"
                .PrintCount = 5
                .PrintComment = "印刷ジョブ"
                .StartPageIndex = 2
                .EndPageIndex = 4
                .OutputFileName = Path.Combine(mdir, "out.txt")
            End With
            Dim fn As String = Path.Combine(mdir, "job.LNPX")
            Assert.True(lp.SaveAll(fn))
            Assert.Equal(CByte(&H1F), File.ReadAllBytes(fn)(0))
            Assert.True(back.LoadAll(fn))
            Assert.Equal(5, back.Info.PrintCount)
            Assert.Equal("印刷ジョブ", back.Info.PrintComment)
            ' Comparing the full serialized info catches any member SaveAll or LoadAll drops,
            ' beyond the two checked one by one.
            Assert.Equal(xml(lp.Info), xml(back.Info))
        End Using
    End Sub

    <Fact> Public Sub DirectCommandsGoToTheDeviceFile()
        Dim dev As String = Path.Combine(mdir, "cmm.prn")
        Using frm As New Form, lp As New clsLabelPrint
            ' Two faces put the barcode into the stream twice, as fields 01 and 02.
            Dim lab As clsLabel = make_label("直接出力", 2)
            lab.PrinterInfo.CmmDirect = True
            lab.PrinterInfo.CmmPrinterName = "VP-3000W(12)"
            ' With CmmDirect on, DoPrint writes the command stream to the file named by
            ' CmmDeviceName, which the assertions read back as bytes.
            lab.PrinterInfo.CmmDeviceName = dev
            lp.Label = lab
            Assert.True(lp.DoPrint(frm, 1, Nothing, False))
        End Using
        Dim sjis As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim stream As String = sjis.GetString(File.ReadAllBytes(dev))
        ' Chr(2) and Chr(3) are the STX and ETX control characters that the asserted commands
        ' start and end with.
        Assert.StartsWith(Chr(2) & "F00", stream)
        ' the JAN barcode with its check digit (4), as field 01
        Assert.Contains("D014901234567894" & Chr(3), stream)
        ' the back face's barcode goes on numbering, as field 02
        Assert.Contains("D024901234567894" & Chr(3), stream)
        ' the text goes out as an image (M header, I rows)
        Assert.Contains(Chr(2) & "M01", stream)
    End Sub
End Class
