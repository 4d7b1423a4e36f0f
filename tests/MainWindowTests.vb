Imports System.Drawing
Imports System.Windows.Forms

Public Class MainWindowTests
    ' 起動すると新しいパターンが開き、ツールボックスと同じドロップで置いたテキストがレイアウトに描かれる
    ' 一時フォルダを HOME にしてメインウインドウを開き、action を実行する
    Private Shared Sub with_main(ByVal action As Action(Of frmMain, String))
        ' HOME and XDG_CONFIG_HOME point at a fresh temp folder before frmMain is built. Settings
        ' the window keeps under those folders then land in the throwaway folder.
        Dim home As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim old_home As String = Environment.GetEnvironmentVariable("HOME")
        Directory.CreateDirectory(home)
        Environment.SetEnvironmentVariable("HOME", home)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", home)
        Try
            Using frm As New frmMain
                frm.Show()
                ' Lets the messages queued by Show run before the action touches the window.
                Application.DoEvents()
                action(frm, home)
                frm.Close()
            End Using
        Finally
            Environment.SetEnvironmentVariable("HOME", old_home)
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Nothing)
            If Directory.Exists(home) Then Directory.Delete(home, True)
        End Try
    End Sub

    Private Shared Function member(ByVal frm As frmMain, ByVal name As String) As Object
        ' Reads a private instance field of frmMain by name. GetField returns Nothing for an
        ' unknown name, so a wrong name fails with a null reference.
        Return GetType(frmMain).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm)
    End Function

    <Fact> Public Sub MainWindowOpensNewPatternAndShowsADroppedTextField()
        with_main(
            Sub(frm, home)
                Dim lay As ctlLayout = frm.layMain
                ' A new pattern opens at 80 by 50 mm.
                Assert.Equal(New SizeF(80, 50), lay.ActiveFace.Size)
                Dim fld As New clsLayoutField(lay.Label, clsLayoutField.enFieldType.Text, 0)
                fld.ValueString = "■■■■"
                fld.Size = New SizeF(40, 15)
                Dim ddobj As New clsDragDropObject(clsDragDropObject.enDdObject.LayoutFields, New List(Of clsLayoutField) From {fld})
                ' DragEventArgs carries screen coordinates, so the client point 20,120 is
                ' converted first.
                Dim pt As Point = lay.PointToScreen(New Point(20, 120))
                Dim ev As New DragEventArgs(New DataObject(ddobj), 0, pt.X, pt.Y, DragDropEffects.Copy, DragDropEffects.Copy)
                ' OnDragDrop is protected, so it is called through reflection.
                GetType(ctlLayout).GetMethod("OnDragDrop", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lay, {ev})
                Application.DoEvents()
                Assert.Contains(fld, lay(clsLabel.enLayer.Layout).Fields)
                Assert.Same(fld, frm.grdProperty.SelectedObject)
                Using bmp As New Bitmap(lay.Width, lay.Height)
                    lay.DrawToBitmap(bmp, New Rectangle(Point.Empty, lay.Size))
                    Dim dark As Integer = 0
                    For x As Integer = 0 To bmp.Width - 1 Step 2
                        For y As Integer = 0 To bmp.Height - 1 Step 2
                            ' Samples every second pixel and counts those with brightness below
                            ' 0.5. More than 20 shows that the ■ text was drawn.
                            If bmp.GetPixel(x, y).GetBrightness < 0.5 Then dark += 1
                        Next
                    Next
                    Assert.True(dark > 20, "dark pixels: " & dark)
                End Using
            End Sub)
    End Sub

    ' 差込印刷は開始～終了ページ(1～)の行だけを、行の枚数に予備枚数を足して印刷する
    <Fact> Public Sub MergePrintTakesThePageRangeAndAddsTheSpareCount()
        with_main(
            Sub(frm, home)
                Dim csv As String = Path.Combine(home, "data.csv")
                ' The rows are りんご 2, みかん 1, ぶどう 3 and もも 5. WriteAllText without an encoding
                ' writes UTF-8, which matches code page 65001 below.
                File.WriteAllText(csv, "name,count" & vbCrLf & "りんご,2" & vbCrLf & "みかん,1" & vbCrLf & "ぶどう,3" & vbCrLf & "もも,5" & vbCrLf)
                Dim lab As clsLabel = frm.layMain.Label
                Dim txt As New clsLayoutField(lab, clsLayoutField.enFieldType.Text, 0)
                txt.ImportItemName = "name"
                lab.Label(0)(clsLabel.enLayer.Layout).Fields.Add(txt)
                lab.PrinterInfo.PrinterName = "PDF"
                lab.PrinterInfo.PrinterProperty = "A4"
                frm.mnuPrintSetting.PerformClick()
                Dim lp As clsLabelPrint = CType(member(frm, "mprint"), clsLabelPrint)
                With lp.Info
                    .ImportFile = csv
                    .ImportFieldPrintCount = "count"
                    .ImportFileCodePage = 65001
                    .StartPageIndex = 2
                    .EndPageIndex = 3
                    ' Pages 2 to 3 select みかん (count 1) and ぶどう (count 3). With one spare each,
                    ' this gives 2 + 4 = 6 copies.
                    .PrintAddCount = 1
                    .OutputFileName = Path.Combine(home, "out.txt")
                End With
                Dim copies As Integer = 0
                ' Adds up the Copies of each printed page, so each row's copies are read from the
                ' printer settings.
                AddHandler lp.Info.Document.PrintPage, Sub(s, e) copies += e.PageSettings.PrinterSettings.Copies
                GetType(frmMain).GetMethod("do_print", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, Nothing)
                Assert.Equal((1 + 1) + (3 + 1), copies)
                ' After printing, the text field holds ぶどう, the last row in the range.
                Assert.Equal("ぶどう", lp.Label.Label(0)(clsLabel.enLayer.Layout).Fields(0).ValueString)
            End Sub)
    End Sub

    ' 印刷設定の注釈は、同じパターンのまま印刷設定を表示し直しても残る
    <Fact> Public Sub PrintCommentStaysWhileThePatternIsTheSame()
        with_main(
            Sub(frm, home)
                frm.mnuPrintSetting.PerformClick()
                Dim lp As clsLabelPrint = CType(member(frm, "mprint"), clsLabelPrint)
                lp.Info.PrintComment = "出荷分"
                ' Showing the settings again for the same pattern must keep the comment.
                frm.mnuPrintSetting.PerformClick()
                Assert.Equal("出荷分", lp.Info.PrintComment)
                frm.mnuNew.PerformClick() '新しいパターンは自分の注釈(ファイル名)から
                frm.mnuPrintSetting.PerformClick()
                Assert.Equal("", lp.Info.PrintComment)
                For Each name As String In {"a", "b"} '別の名前で保存すると、その名前が注釈
                    Assert.True(frm.layMain.Label.SaveAll(Path.Combine(home, name & ".LNAX")))
                    frm.mnuPrintSetting.PerformClick()
                    ' a.LNAX gives the comment a, so the comment is the file name without its
                    ' extension.
                    Assert.Equal(name, lp.Info.PrintComment)
                Next
            End Sub)
    End Sub

    ' 差込の行が指定するパターンは、差込ファイルとは別の、今のパターンのフォルダからも探す
    <Fact> Public Sub MergeRowFindsThePatternBesideTheCurrentOne()
        with_main(
            Sub(frm, home)
                Dim pat As String = Directory.CreateDirectory(Path.Combine(home, "pat")).FullName
                Dim data As String = Directory.CreateDirectory(Path.Combine(home, "data")).FullName
                Dim other As New clsLabel(New SizeF(30, 20), Color.White)
                Assert.True(other.SaveAll(Path.Combine(pat, "b.LNAX")))
                Assert.True(frm.layMain.Label.SaveAll(Path.Combine(pat, "a.LNAX")))
                ' The data row names b.LNAX with no folder, and the data file lives in a different
                ' folder from both patterns.
                File.WriteAllText(Path.Combine(data, "data.csv"), "pattern" & vbCrLf & "b.LNAX" & vbCrLf)
                ' Opening a.LNAX through reflection makes pat the current pattern's folder.
                GetType(frmMain).GetMethod("open_label", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {Path.Combine(pat, "a.LNAX")})
                frm.mnuPrintSetting.PerformClick()
                Dim lp As clsLabelPrint = CType(member(frm, "mprint"), clsLabelPrint)
                Assert.Equal(Path.Combine(pat, "a.LNAX"), lp.Info.LabelFullName)
                lp.Info.ImportFile = Path.Combine(data, "data.csv")
                lp.Info.ImportFieldLabelName = "pattern"
                Using map As New clsLabelMap(lp)
                    Assert.True(map.LabelImport(lp.Label, False))
                End Using
                ' The 30 by 20 mm size shows that the row's pattern was found in pat, not beside
                ' the data file.
                Assert.Equal(New SizeF(30, 20), lp.Label.Label(0).Size)
            End Sub)
    End Sub

    ' 版の裏面は、パターンにその面があるときだけ出力する
    <Fact> Public Sub SheetOutputsTheRearFaceOnlyWhenThePatternHasIt()
        with_main(
            Sub(frm, home)
                Dim fn As String = Path.Combine(home, "one.LNA")
                Assert.True(New clsLabel(New SizeF(50, 30), Color.White).SaveAll(fn))
                Dim sheet As clsHanSheet = CType(member(frm, "msheet"), clsHanSheet)
                sheet.HanInfo.LabelFullName = fn
                ' The sheet reads its pattern when laid out, so HanLayout is called again after
                ' the file is rewritten.
                sheet.HanLayout()
                Assert.Equal(1, sheet.HanInfo.LabelPrintFace2)
                Assert.Equal({0}, frm.sheet_faces())
                ' The pattern is saved again with 2 as the third constructor argument, after which
                ' the sheet's faces must include 1.
                Assert.True(New clsLabel(New SizeF(50, 30), Color.White, 2).SaveAll(fn))
                sheet.HanLayout()
                Assert.Equal({0, 1}, frm.sheet_faces())
            End Sub)
    End Sub
End Class
