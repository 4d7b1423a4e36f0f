Imports System.Drawing
Imports System.Windows.Forms

Public Class MainWindowTests
    ' 起動すると新しいパターンが開き、ツールボックスと同じドロップで置いたテキストがレイアウトに描かれる
    <Fact> Public Sub MainWindowOpensNewPatternAndShowsADroppedTextField()
        Dim home As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim old_home As String = Environment.GetEnvironmentVariable("HOME")
        Environment.SetEnvironmentVariable("HOME", home)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", home)
        Try
            Using frm As New frmMain
                frm.Show()
                Application.DoEvents()
                Dim lay As ctlLayout = frm.layMain
                Assert.Equal(New SizeF(80, 50), lay.ActiveFace.Size)
                Dim fld As New clsLayoutField(lay.Label, clsLayoutField.enFieldType.Text, 0)
                fld.ValueString = "■■■■"
                fld.Size = New SizeF(40, 15)
                Dim ddobj As New clsDragDropObject(clsDragDropObject.enDdObject.LayoutFields, New List(Of clsLayoutField) From {fld})
                Dim pt As Point = lay.PointToScreen(New Point(20, 120))
                Dim ev As New DragEventArgs(New DataObject(ddobj), 0, pt.X, pt.Y, DragDropEffects.Copy, DragDropEffects.Copy)
                GetType(ctlLayout).GetMethod("OnDragDrop", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lay, {ev})
                Application.DoEvents()
                Assert.Contains(fld, lay(clsLabel.enLayer.Layout).Fields)
                Assert.Same(fld, frm.grdProperty.SelectedObject)
                Using bmp As New Bitmap(lay.Width, lay.Height)
                    lay.DrawToBitmap(bmp, New Rectangle(Point.Empty, lay.Size))
                    Dim dark As Integer = 0
                    For x As Integer = 0 To bmp.Width - 1 Step 2
                        For y As Integer = 0 To bmp.Height - 1 Step 2
                            If bmp.GetPixel(x, y).GetBrightness < 0.5 Then dark += 1
                        Next
                    Next
                    Assert.True(dark > 20, "dark pixels: " & dark)
                End Using
                frm.Close()
            End Using
        Finally
            Environment.SetEnvironmentVariable("HOME", old_home)
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Nothing)
            If Directory.Exists(home) Then Directory.Delete(home, True)
        End Try
    End Sub
End Class
