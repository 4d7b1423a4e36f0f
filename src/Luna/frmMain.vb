Imports System.IO

Namespace Luna
''' <summary>
''' メインウインドウ：パターンを表示・編集し、各機能を呼び出す
''' </summary>
Public Class frmMain
    Private mlabel As clsLabel = Nothing
    Private mprint As clsLabelPrint = Nothing
    Private msheet As clsHanSheet = Nothing
    Private mimport As clsImportData = Nothing
    Private mmaster_file As String = Nothing
    Private mmaster_sheet As String = ""
    Private mprint_label As clsLabel = Nothing '印刷に渡したパターン(ファイル名は印刷設定の LabelFullName。注釈はどちらかが変わるまで残す)

#Region "起動と終了"
    ''' <summary>
    ''' Startup runs in a fixed order: settings, saved window bounds, the print and sheet objects,
    ''' the toolbars, then a pattern (the command-line file, else a new one), and finally the folder
    ''' list.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        LunaSetting.SettingLoad()
        clsShared.ParentSetting = My.Settings
        clsFileName.CurrentPath = clsFileName.MyDocumentsPath()
        ' CreateDirectory does nothing when the folder already exists; it makes sure
        ' Directory.GetFiles in folder_update at the end of Load has a folder to read.
        Directory.CreateDirectory(clsFileName.CurrentPath)
        Dim fi As LunaSetting.tFormInfo
        ' Only when saved window info exists are the position, size and state restored; otherwise
        ' the designer's start position is kept.
        If LunaSetting.LoadFormInfo(Me.Name, fi) Then
            Me.StartPosition = FormStartPosition.Manual '保存した位置に出す(中央に寄せない)
            Me.Bounds = fi.rect
            Me.WindowState = fi.state
        End If
        mprint = New clsLabelPrint
        msheet = New clsHanSheet(300)
        ' The colour combo is hosted inside tsColor, so its commit event is wired here by hand;
        ' tsColor_Changed has no Handles clause of its own.
        AddHandler CType(tsColor.Control, ctlColorDropDown).cbxColor.SelectionChangeCommitted, AddressOf tsColor_Changed
        tsZoom.TrackBar.Minimum = 5
        ' zoom_update multiplies this value by 4, so the start value 24 gives a layout dpi of 96
        ' and the minimum 5 gives 20.
        tsZoom.TrackBar.Value = 24
        ctlImageListEdit.ItemSize = New Size(32, 32) '画像リストの編集で使う前に決める
        tbxField.LoadToolBox()
        ' Only the first argument is used, and only when it names an existing file; it is made
        ' absolute so LabelFile and the folder list get a full path. If loading fails, mlabel
        ' stays Nothing and the next line creates a new pattern.
        If My.Application.CommandLineArgs.Count > 0 AndAlso File.Exists(My.Application.CommandLineArgs(0)) Then open_label(Path.GetFullPath(My.Application.CommandLineArgs(0)))
        ' PerformClick runs mnuNew_Click, so Load always ends with a pattern set; the other
        ' handlers use mlabel without checking for Nothing.
        If mlabel Is Nothing Then mnuNew.PerformClick()
        ' open_label has already set CurrentPath to the opened pattern's folder, so the list shows
        ' that folder; without a command-line file it shows the documents folder set above.
        folder_update(clsFileName.CurrentPath)
    End Sub

    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Dim fi As New LunaSetting.tFormInfo
        fi.name = Me.Name
        ' A minimized window is saved as Normal so the next start does not open minimized. A
        ' maximized window saves RestoreBounds, so restoring it later returns to its normal size.
        fi.state = If(Me.WindowState = FormWindowState.Minimized, FormWindowState.Normal, Me.WindowState)
        fi.rect = If(Me.WindowState = FormWindowState.Normal, Me.Bounds, Me.RestoreBounds)
        LunaSetting.SaveFormInfo(Me.Name, fi)
        LunaSetting.SettingSave()
    End Sub

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub
#End Region

#Region "表示"
    ''' <summary>
    ''' Common path for new, opened and block-based patterns. An undo snapshot is taken first so
    ''' Undo can return to this state; then the layout, title, zoom and property grid are refreshed.
    ''' </summary>
    Private Sub set_label(ByVal lab As clsLabel)
        mlabel = lab
        mlabel.SaveForUndo(True, 10)
        layMain.Label = mlabel
        Me.Text = clsFileName.GetFileName(mlabel.LabelFile, clsMessage.Text("新しいパターン")) & " - Luna"
        zoom_update()
        select_update()
    End Sub

    ''' <summary>
    ''' The trackbar value times 4 is the layout dpi, and the rulers take pixels per millimetre (dpi
    ''' / 25.4). Example: value 24 gives 96 dpi and about 3.78 px/mm. The ruler offsets are then
    ''' resynced, because the scroll position can change after the layout is redrawn.
    ''' </summary>
    Private Sub zoom_update()
        layMain.LayoutDPICommon = tsZoom.TrackBar.Value * 4
        hsRuler.ScaleFactor = layMain.LayoutDPICommon / 25.4F
        vsRuler.ScaleFactor = hsRuler.ScaleFactor
        pnScroll_Scroll(Nothing, Nothing)
    End Sub

    Private Sub tsZoom_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tsZoom.ValueChanged
        zoom_update()
    End Sub

    ''' <summary>
    ''' The rulers recompute their scale after the view panel's size changes.
    ''' </summary>
    Private Sub pnView_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles pnView.Resize
        hsRuler.ScaleSizeChanged()
        vsRuler.ScaleSizeChanged()
    End Sub

    ''' <summary>
    ''' AutoScrollPosition is negative once scrolled, so it is negated to get the offset: scrolled
    ''' 120 px right gives X = -120 and ScaleScroll 120. Wheel scrolling is handled as well, so the
    ''' rulers follow it.
    ''' </summary>
    Private Sub pnScroll_Scroll(ByVal sender As Object, ByVal e As EventArgs) Handles pnScroll.Scroll, pnScroll.MouseWheel
        hsRuler.ScaleScroll = -pnScroll.AutoScrollPosition.X
        vsRuler.ScaleScroll = -pnScroll.AutoScrollPosition.Y
    End Sub

    ''' <summary>
    ''' フォルダのパターンのサムネイルを一覧に表示
    ''' </summary>
    Private Sub folder_update(ByVal dir As String)
        ' Setting CurrentPath here also makes file_name open its dialogs in this folder.
        clsFileName.CurrentPath = dir
        lvPattern.Items.Clear()
        ' The image list is cleared together with the list so that thumbnail indexes stay aligned
        ' with the items.
        ilThumbnail.Images.Clear()
        ' Only files directly in the folder are listed, and only those that IsFileType accepts as
        ' patterns.
        For Each fn As String In Directory.GetFiles(dir)
            If Not clsFileName.IsFileType(clsFileName.enFileType.Pattern, fn) Then Continue For
            Dim img As Integer = -1
            ' Only the first thumbnail file is used; when there is none, img stays -1 and the item
            ' shows no image.
            Dim th As String() = clsLabel.ThumbnailFiles(fn)
            If th IsNot Nothing AndAlso th.Length > 0 Then
                ' The image is copied into a new Bitmap and the loaded one is disposed, so the
                ' thumbnail file is not left locked by Image.FromFile.
                Using bmp As Image = Image.FromFile(th(0))
                    ilThumbnail.Images.Add(New Bitmap(bmp))
                End Using
                img = ilThumbnail.Images.Count - 1
            End If
            ' The Tag holds the full path that lvPattern_ItemActivate passes to open_label.
            lvPattern.Items.Add(New ListViewItem(Path.GetFileName(fn), img) With {.Tag = fn})
        Next
    End Sub

    Private Sub lvPattern_ItemActivate(ByVal sender As Object, ByVal e As EventArgs) Handles lvPattern.ItemActivate
        If lvPattern.SelectedItems.Count = 0 Then Return '空白のダブルクリック
        open_label(CStr(lvPattern.SelectedItems(0).Tag))
    End Sub

    Private Function selected_fields() As List(Of clsLayoutField)
        Return layMain.SelectedFields()
    End Function

    ''' <summary>
    ''' 選択したフィールド(無ければパターン)をプロパティに表示
    ''' </summary>
    Private Sub select_update()
        ' With nothing selected the grid shows the pattern info. With a selection, only the first
        ' field is shown, and the font and colour boxes take that field's values.
        Dim flds As List(Of clsLayoutField) = selected_fields()
        If flds.Count = 0 Then
            grdProperty.SelectedObjectUpdate = mlabel.LabelInfo
        Else
            grdProperty.SelectedObjectUpdate = flds(0)
            tsFont.SelectFont = flds(0).FontName
            tsColor.SelectColor = flds(0).ForeColor
        End If
    End Sub

    ''' <summary>
    ''' 編集の後：Undoに保存して再描画
    ''' </summary>
    Private Sub edited(Optional ByVal reselect As Boolean = True)
        ' Setting EditFlag is the step that the summary calls saving for Undo. LayoutUpdate(True)
        ' then redraws the layout.
        mlabel.EditFlag = True
        layMain.LayoutUpdate(True)
        ' Passing False keeps the grid on what it shows now (pattern, face or printer) instead of
        ' jumping to the selected fields.
        If reselect Then select_update()
    End Sub

    Private Sub layMain_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles layMain.MouseUp
        ' A click or drag on the layout can change the selection, so the grid is refreshed after
        ' every mouse-up.
        select_update()
    End Sub

    ''' <summary>
    ''' マルチテーブルのフィールドはドロップオブジェクトにして渡す
    ''' </summary>
    Private Sub layMain_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles layMain.DragEnter
        ' Each dragged field is replaced by a copy made with Duplicate, so every drop adds new
        ' field objects instead of sharing the dragged ones.
        Dim flds As List(Of clsLayoutField) = TryCast(e.Data.GetData(GetType(List(Of clsLayoutField))), List(Of clsLayoutField))
        If flds IsNot Nothing Then e.Data.SetData(New clsDragDropObject(clsDragDropObject.enDdObject.LayoutFields, flds.Select(Function(f) f.Duplicate).ToList))
    End Sub

    Private Sub layMain_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles layMain.DragDrop
        '追加されたあとで
        Me.BeginInvoke(New MethodInvoker(AddressOf select_update)) 'ctlLayout が EditFlag(Undo)を立てる
    End Sub

    Private Sub layMain_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles layMain.DoubleClick
        ' Only the first selected field is edited.
        Dim flds As List(Of clsLayoutField) = selected_fields()
        If flds.Count = 0 Then Return
        Using frm As New frmFieldEdit
            ' When Setup returns False the dialog is not shown, but IsUpdate is still checked
            ' below.
            If frm.Setup(Me, layMain, flds(0), layMain.RectangleToScreen(layMain.ClientRectangle)) Then frm.ShowDialog()
            If frm.IsUpdate Then edited()
        End Using
    End Sub

    Private Sub grdProperty_PropertyValueChanged(ByVal s As Object, ByVal e As PropertyValueChangedEventArgs) Handles grdProperty.PropertyValueChanged
        If grdProperty.SelectedObject Is mprint.Info OrElse grdProperty.SelectedObject Is msheet.HanInfo Then Return '印刷・版の設定はパターンの編集ではない
        Dim fld As clsLayoutField = TryCast(grdProperty.SelectedObject, clsLayoutField)
        If fld IsNot Nothing Then fld.UpdateFlag = True '描画のバッファを作り直す(種別の変更など)
        ' FaceUpdate runs for every edit made in the grid, whether it was to a field, the pattern,
        ' a face or the printer.
        mlabel.FaceUpdate()
        edited(fld IsNot Nothing) 'パターン・面・プリンターの設定はそのまま表示する
        grdProperty.Refresh() '種別が変わると表示する項目も変わる
    End Sub

    Private Sub tsFont_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs) Handles tsFont.SelectionChangeCommitted
        ' All selected fields get the font, although select_update shows only the first. With no
        ' selection the loop does nothing, but edited still sets EditFlag.
        For Each fld As clsLayoutField In selected_fields()
            fld.FontName = tsFont.SelectFont
        Next
        edited()
    End Sub

    Private Sub tsColor_Changed(ByVal sender As Object, ByVal e As EventArgs)
        ' Wired by hand in Load. Like the font box, this applies the colour to every selected
        ' field.
        For Each fld As clsLayoutField In selected_fields()
            fld.ForeColor = tsColor.SelectColor
        Next
        edited()
    End Sub

    ''' <summary>
    ''' One handler serves five menu items; the sender decides which object the grid shows. For the
    ''' print settings, print_label runs first so that the shown Info belongs to the current
    ''' pattern.
    ''' </summary>
    Private Sub mnuProp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPropLabel.Click, mnuPropFace.Click, mnuPropPrinter.Click, mnuPrintSetting.Click, mnuSheetSetting.Click
        If sender Is mnuPropLabel Then grdProperty.SelectedObjectUpdate = mlabel.LabelInfo
        If sender Is mnuPropFace Then grdProperty.SelectedObjectUpdate = layMain.ActiveFace
        If sender Is mnuPropPrinter Then grdProperty.SelectedObjectUpdate = mlabel.PrinterInfo
        If sender Is mnuPrintSetting Then
            print_label()
            grdProperty.SelectedObjectUpdate = mprint.Info
        End If
        If sender Is mnuSheetSetting Then grdProperty.SelectedObjectUpdate = msheet.HanInfo
    End Sub

    ''' <summary>
    ''' このパターンのプリンター設定を新しいパターンの既定にする
    ''' </summary>
    Private Sub mnuPrinterDefault_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPrinterDefault.Click
        mlabel.PrinterInfo.SaveDefaultValue()
    End Sub
#End Region

#Region "ファイル"
    ''' <summary>
    ''' ファイル名をダイアログで選ぶ(取消は空文字)
    ''' </summary>
    Private Function file_name(ByVal save As Boolean, ByVal typ As clsFileName.enFileType, Optional ByVal fn As String = "") As String
        ' Returns "" on cancel, and every caller checks for Length 0. Only the file-name part of
        ' fn is used, so "C:\a\b.lnax" is offered as "b.lnax" inside CurrentPath.
        Dim info As New clsFileName.clsFileDialogInfo(typ)
        ' The SaveFileDialog is cast to FileDialog so that both branches of If have a common type.
        Using dlg As FileDialog = If(save, CType(New SaveFileDialog, FileDialog), New OpenFileDialog)
            dlg.Filter = info.Filter
            dlg.FilterIndex = info.FilterIndex
            dlg.DefaultExt = info.DefaultExt
            dlg.InitialDirectory = clsFileName.CurrentPath
            dlg.FileName = Path.GetFileName(fn)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return ""
            Return dlg.FileName
        End Using
    End Function

    Private Sub mnuNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuNew.Click, tsNew.Click
        ' Every new pattern starts at 80 x 50 with a white background; mnuOpenBlock uses the same
        ' size.
        set_label(New clsLabel(New SizeF(80, 50), Color.White))
    End Sub

    Private Sub mnuOpen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuOpen.Click, tsOpen.Click
        ' On cancel, file_name returns "", which open_label ignores.
        open_label(file_name(False, clsFileName.enFileType.Pattern))
    End Sub

    Private Sub open_label(ByVal fn As String)
        If fn.Length = 0 Then Return
        ' The file is loaded into a fresh object, so a failed load leaves the current pattern
        ' untouched. On success the folder list switches to the pattern's folder.
        Dim lab As New clsLabel
        If Not lab.LoadAll(fn) Then Return
        set_label(lab)
        folder_update(Path.GetDirectoryName(lab.LabelFile))
    End Sub

    Private Sub mnuSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSave.Click, mnuSaveAs.Click, tsSave.Click
        ' The current file name is reused unless Save As was chosen or LabelFile is not a pattern
        ' file name, in which case the dialog asks for one, suggesting the current name.
        Dim fn As String = mlabel.LabelFile
        If sender Is mnuSaveAs OrElse Not clsFileName.IsFileType(clsFileName.enFileType.Pattern, fn) Then fn = file_name(True, clsFileName.enFileType.Pattern, fn)
        ' On cancel or a failed SaveAll nothing changes, including EditFlag.
        If fn.Length = 0 OrElse Not mlabel.SaveAll(fn) Then Return
        mlabel.EditFlag = False
        ' A thumbnail is written after saving, and the folder is then re-read so the list shows
        ' it.
        mlabel.Thumbnail(fn)
        Me.Text = Path.GetFileName(fn) & " - Luna"
        folder_update(Path.GetDirectoryName(fn))
    End Sub

    Private Sub mnuOpenBlock_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuOpenBlock.Click
        Dim fn As String = file_name(False, clsFileName.enFileType.Block)
        If fn.Length = 0 Then Return
        ' The block becomes a new pattern of its own and is not merged into the current one.
        Dim lab As New clsLabel(New SizeF(80, 50), Color.White)
        If lab.LoadBlock(fn) Then set_label(lab)
    End Sub

    ''' <summary>
    ''' 選択したフィールド(無ければレイアウト1のすべて)をブロックに保存
    ''' </summary>
    Private Sub mnuSaveBlock_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSaveBlock.Click
        ' The selected fields are saved, or all fields of the Layout layer when none are selected.
        ' The third argument is True exactly when the whole layer is saved.
        Dim flds As List(Of clsLayoutField) = selected_fields()
        Dim fn As String = file_name(True, clsFileName.enFileType.Block)
        If fn.Length > 0 Then mlabel.SaveBlock(fn, If(flds.Count > 0, flds, layMain(clsLabel.enLayer.Layout).Fields), flds.Count = 0)
    End Sub

    ''' <summary>
    ''' Wingsのレイアウト・ブロック・画像グループを変換
    ''' </summary>
    Private Sub mnuWings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWings.Click
        Dim fn As String = file_name(False, clsFileName.enFileType.Wings)
        If fn.Length = 0 Then Return
        Dim dst As String
        ' The file kind is chosen by extension, upper-cased so the case does not matter; any other
        ' extension does nothing. Each kind suggests the Luna extension beside the source file.
        Select Case Path.GetExtension(fn).ToUpper
            Case ".JPW"
                dst = file_name(True, clsFileName.enFileType.Pattern, Path.ChangeExtension(fn, ".LNAX"))
                ' Only a converted layout is opened afterwards, and only when LabelToLuna returns
                ' True.
                If dst.Length > 0 AndAlso New Wings.clsWingsLabel().LabelToLuna(fn, dst) Then open_label(dst)
            Case ".JPB"
                dst = file_name(True, clsFileName.enFileType.Block, Path.ChangeExtension(fn, ".LNBX"))
                ' Call is needed to invoke a method on a New expression as a statement; the result
                ' is not checked.
                If dst.Length > 0 Then Call New Wings.clsWingsLabel().BlockToLuna(fn, dst)
            Case ".JPE"
                dst = file_name(True, clsFileName.enFileType.GroupImage, Path.ChangeExtension(fn, ".LNIX"))
                If dst.Length > 0 Then Wings.clsWingsFile.ImageGroupToLuna(fn, dst)
        End Select
    End Sub
#End Region

#Region "編集"
    Private Sub mnuUndo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuUndo.Click
        ' When no undo state is restored, nothing changes. Otherwise the label is handed to
        ' layMain again so the restored state is drawn, then the zoom and grid are refreshed, the
        ' same as set_label without the snapshot and title.
        If Not mlabel.LoadForUndo() Then Return
        layMain.Label = mlabel
        zoom_update()
        select_update()
    End Sub

    Private Sub mnuSelect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSelectAll.Click, mnuSelectRev.Click, mnuDelete.Click
        ' Every layer from Layout to Layout4 is handled the same way.
        For layer As clsLabel.enLayer = clsLabel.enLayer.Layout To clsLabel.enLayer.Layout4
            If sender Is mnuSelectAll Then layMain(layer).SelectAll(True)
            If sender Is mnuSelectRev Then layMain(layer).SelectRev()
            If sender Is mnuDelete Then layMain(layer).Delete()
        Next
        ' In a single-line If, the colon-joined statements after Else all belong to Else. Delete
        ' goes through edited, which marks the change and refreshes the grid itself.
        If sender Is mnuDelete Then edited() Else layMain.Invalidate() : select_update()
    End Sub

    Private Sub mnuAlign_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAlignLeft.Click, mnuAlignCenter.Click, mnuAlignRight.Click, mnuAlignTop.Click, mnuAlignMiddle.Click, mnuAlignBottom.Click
        ' Each align menu item's Tag must hold an enAlignment value; it is cast straight from Tag.
        Dim typ As clsLayoutFormat.enAlignment = CType(CType(sender, ToolStripItem).Tag, clsLayoutFormat.enAlignment)
        ' The reference rectangle is the whole active face, starting at the origin.
        Dim rc As New RectangleF(PointF.Empty, layMain.ActiveFace.Size)
        Dim pt As PointF
        For layer As clsLabel.enLayer = clsLabel.enLayer.Layout To clsLabel.enLayer.Layout4
            ' Left, centre and right align horizontally; top, middle and bottom vertically.
            If sender Is mnuAlignLeft OrElse sender Is mnuAlignCenter OrElse sender Is mnuAlignRight Then
                layMain(layer).AlignmentH(typ, rc, pt)
            Else
                layMain(layer).AlignmentV(typ, rc, pt)
            End If
        Next
        edited()
    End Sub

    ''' <summary>
    ''' 選択したフィールドを指定の間隔(mm)で縦・横に並べる
    ''' </summary>
    Private Sub mnuSpace_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSpaceV.Click, mnuSpaceH.Click
        ' The default is "0", and the title is the menu text without trailing dots. Cancel returns
        ' "", which IsNumeric rejects.
        Dim s As String = InputBox(clsMessage.Text("間隔(mm)"), CType(sender, ToolStripItem).Text.TrimEnd("."c), "0")
        If Not IsNumeric(s) Then Return
        Dim cnt As Integer = 0
        For layer As clsLabel.enLayer = clsLabel.enLayer.Layout To clsLabel.enLayer.Layout4
            ' The values returned by each layer are added up, so edited runs only when some layer
            ' reports a change.
            cnt += If(sender Is mnuSpaceV, layMain(layer).AdjustSpaceV(CSng(s)), layMain(layer).AdjustSpaceH(CSng(s)))
        Next
        If cnt > 0 Then edited()
    End Sub
#End Region

#Region "印刷"
    ''' <summary>
    ''' 印刷にパターンを渡す(Label の設定は注釈をファイル名に戻すので、同じパターンが同じファイル名の間は注釈を残す)
    ''' </summary>
    Private Sub print_label()
        ' The comment is read before Label is assigned, because assigning it resets the comment.
        ' It is restored only for the same pattern object under the same file name. Example: after
        ' Save As, LabelFile differs and the comment is dropped.
        Dim comment As String = mprint.Info.PrintComment
        Dim same As Boolean = mprint_label Is mlabel AndAlso mprint.Info.LabelFullName = mlabel.LabelFile
        mprint.Label = mlabel
        If same Then mprint.Info.PrintComment = comment
        ' This object and file name are remembered for the next comparison. A reopened file is a
        ' new object, so it counts as a different pattern.
        mprint_label = mlabel
        mprint.Info.LabelFullName = mlabel.LabelFile
    End Sub

    Private Sub mnuPrint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPrint.Click, tsPrint.Click
        print_label()
        Using dlg As New frmPrintDialog
            dlg.Document = mprint.Info.Document
            ' Cancel returns before do_print, so nothing is printed.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            With mprint.Label.PrinterInfo
                ' The printer and the dialog's default paper name are written to the pattern when
                ' the printer changed or no paper was recorded yet.
                If .PrinterName <> dlg.Document.PrinterSettings.PrinterName OrElse .PrinterProperty.Length = 0 Then '既定のプリンターには用紙が無い
                    .PrinterName = dlg.Document.PrinterSettings.PrinterName
                    .PrinterProperty = dlg.Document.DefaultPageSettings.PaperSize.PaperName
                End If
            End With
            ' An output file is asked for only when printing to a file; otherwise the name is
            ' cleared.
            mprint.Info.OutputFileName = If(dlg.Document.PrinterSettings.PrintToFile, file_name(True, clsFileName.enFileType.Undef), "")
        End Using
        do_print()
    End Sub

    Private Sub mnuPrintDirect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPrintDirect.Click
        print_label()
        ' Prints with CmmDirect set on the pattern's printer info and without any dialog.
        mprint.Label.PrinterInfo.CmmDirect = True
        do_print()
    End Sub

    ''' <summary>
    ''' 差込データがあれば1行ずつ差し込んで印刷(開始・終了ページまたはダイアログのページ指定、予備枚数、一時停止、パターン保存)
    ''' </summary>
    Private Sub do_print()
        ' Without an import file the pattern is printed once with PrintCount copies.
        If mprint.Info.ImportFile.Length = 0 Then
            mprint.DoPrint(Me, mprint.Info.PrintCount, Nothing, False)
            Return
        End If
        Try
            Using map As New clsLabelMap(mprint)
                ' Page indexes are 1-based, and 0 means all pages. Example: start 0, end 0 and 5
                ' pages gives i = 0..4; start 3, end 10 and 5 pages gives i = 2..4, because last
                ' is clamped to PageCount.
                Dim first As Integer = Math.Max(mprint.Info.StartPageIndex, 1) '1～、0は全ページ
                Dim last As Integer = If(mprint.Info.EndPageIndex > 0, mprint.Info.EndPageIndex, map.PageCount)
                With mprint.Info.Document.PrinterSettings
                    ' A page range picked in the print dialog overrides the stored start and end
                    ' pages.
                    If .PrintRange = Printing.PrintRange.SomePages Then first = .FromPage : last = .ToPage
                End With
                For i As Integer = first - 1 To Math.Min(last, map.PageCount) - 1
                    map.PageIndex = i
                    ' A page whose data cannot be imported is skipped, not printed.
                    If Not map.LabelImport(mprint.Label, False) Then Continue For
                    ' With pause on, each page is confirmed first, and Cancel stops all remaining
                    ' pages.
                    If mprint.Info.PrintPause AndAlso MsgBox(String.Format(clsMessage.Text("{0} / {1} ページを出力します"), i + 1, map.PageCount), MsgBoxStyle.OkCancel Or MsgBoxStyle.Information) <> MsgBoxResult.Ok Then Exit For
                    ' When a save name is set, each imported pattern is saved before printing, and
                    ' cancelling that stops the run.
                    If mprint.Info.ImportFieldLabelSaveName.Length > 0 Then
                        Dim cancel As Boolean = False
                        map.LabelImportSave(mprint.Label, "", cancel)
                        If cancel Then Exit For
                    End If
                    ' Copies are the imported count plus the extra count, printed on the face
                    ' chosen by the map.
                    mprint.DoPrint(Me, map.LabelImportCount + mprint.Info.PrintAddCount, map.LabelImportFace, False)
                Next
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub mnuPrintSettingOpen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPrintSettingOpen.Click
        Dim fn As String = file_name(False, clsFileName.enFileType.Print)
        If fn.Length = 0 OrElse Not mprint.LoadAll(fn) Then Return
        ' The loaded settings are tied to the current pattern, so the print_label call made
        ' through PerformClick finds the same pattern and file name and keeps the loaded comment.
        mprint_label = mlabel : mprint.Info.LabelFullName = mlabel.LabelFile '読み込んだ注釈はこのパターンのもの
        mnuPrintSetting.PerformClick()
    End Sub

    Private Sub mnuPrintSettingSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPrintSettingSave.Click
        ' The settings' own file name is offered as the default.
        Dim fn As String = file_name(True, clsFileName.enFileType.Print, mprint.Info.FileName)
        If fn.Length > 0 Then mprint.SaveAll(fn)
    End Sub
#End Region

#Region "版"
    Private Sub mnuSheetOpen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSheetOpen.Click
        Dim fn As String = file_name(False, clsFileName.enFileType.Sheet)
        ' After loading, the sheet settings are shown in the grid.
        If fn.Length > 0 AndAlso msheet.LoadAll(fn) Then mnuSheetSetting.PerformClick()
    End Sub

    Private Sub mnuSheetSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSheetSave.Click
        Dim fn As String = file_name(True, clsFileName.enFileType.Sheet, msheet.HanInfo.HanFile)
        If fn.Length > 0 Then msheet.SaveAll(fn)
    End Sub

    ''' <summary>
    ''' 版の画像出力・印刷・プレビュー(差込データがあれば差し込む)
    ''' </summary>
    Private Sub mnuSheetOutput_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSheetImage.Click, mnuSheetPrint.Click, mnuSheetPreview.Click
        Dim hmap As clsHanMap = Nothing
        Try
            ' HanLayout runs first so that changed settings affect placement. hmap exists only
            ' when an import file is set and is disposed in Finally even on error.
            msheet.HanLayout() '設定の変更を配置に反映
            If msheet.HanInfo.ImportFile.Length > 0 Then hmap = New clsHanMap(msheet)
            Dim faces As Integer() = sheet_faces()
            If sender Is mnuSheetImage Then
                msheet.HanInfo.ImageFileName = file_name(True, clsFileName.enFileType.ImageBitmap, msheet.HanInfo.ImageFileName)
                msheet.OutputImage(hmap, faces)
            ElseIf sender Is mnuSheetPrint Then
                Dim idx As Integer = 0
                ' Pages are the data pages (1 without data) times the faces. Example: 3 pages with
                ' faces {0, 1} give 6 pages; idx 2 prints page 1 (2 \ 2) on face 0 (2 Mod 2).
                Dim count As Integer = If(hmap Is Nothing, 1, hmap.PageCount) * faces.Length
                Using pd As New Printing.PrintDocument
                    ' With an empty name the default printer is kept.
                    If msheet.HanInfo.PrinterName.Length > 0 Then pd.PrinterSettings.PrinterName = msheet.HanInfo.PrinterName
                    ' The lambda captures idx, so the count advances across PrintPage calls, and
                    ' HasMorePages turns False after the last page.
                    AddHandler pd.PrintPage, Sub(s As Object, ev As Printing.PrintPageEventArgs)
                                                 ev.Graphics.PageUnit = GraphicsUnit.Pixel 'HanPrint はピクセル(Graphics の dpi)で描く
                                                 msheet.HanPrint(ev, idx \ faces.Length, faces(idx Mod faces.Length), hmap)
                                                 idx += 1
                                                 ev.HasMorePages = idx < count
                                             End Sub
                    pd.Print()
                End Using
            Else
                ' The first page is previewed at 96 dpi in a zoomed 600 x 800 window; the form and
                ' the image are disposed once it closes.
                Using img As Image = msheet.MakePreview(0, hmap, 96), frm As New Form
                    frm.Text = mnuSheetPreview.Text
                    frm.Size = New Size(600, 800)
                    frm.BackgroundImage = img
                    frm.BackgroundImageLayout = ImageLayout.Zoom
                    frm.ShowDialog(Me)
                End Using
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        Finally
            If hmap IsNot Nothing Then hmap.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' 版に出力する面(裏面はパターンにあるときだけ)
    ''' </summary>
    Friend Function sheet_faces() As Integer()
        With msheet.HanInfo
            ' Returns face indexes, not LabelPrintFace2 itself. Face 1 is added only when
            ' LabelPrintFace2 is a valid face of the sheet's pattern: a value of -1, or 1 with a
            ' face count of 1, gives {0}.
            Return If(.LabelPrintFace2 >= 0 AndAlso .LabelPrintFace2 < .Label.LabelFaceCount, {0, 1}, {0})
        End With
    End Function
#End Region

#Region "データ"
    ''' <summary>
    ''' 差込データの最初の表をグリッドに表示(列をレイアウトへドラッグできる)
    ''' </summary>
    Private Sub mnuImport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuImport.Click
        Dim fn As String = file_name(False, clsFileName.enFileType.Import)
        If fn.Length = 0 Then Return
        ' The import grid reads the first row as column names, uses the print settings' code page,
        ' and allows free column selection. table_show() clears mmaster_file, so drags from it are
        ' not master items.
        If show_first_table(fn, True, ctlFlexGrid.enSelectionType.FreeColumn, mprint.Info.ImportFileCodePage) IsNot Nothing Then table_show()
    End Sub

    ''' <summary>
    ''' 差込データ・マスター表の最初の表をグリッドに表示(header: 1行目が列名)。表の名前を返す(読めないときは Nothing)
    ''' </summary>
    Private Function show_first_table(ByVal fn As String, ByVal header As Boolean, ByVal sel As ctlFlexGrid.enSelectionType, ByVal codepage As Integer) As String
        ' Only one import source is kept; the previous one is disposed before it is replaced.
        If mimport IsNot Nothing Then mimport.Dispose()
        mimport = New clsImportData
        mimport.CsvData.Encode = clsEncode.GetEncodingInfo(codepage)
        mimport.Header = header
        If Not mimport.OpenDataFile(fn) Then Return Nothing
        grdTable.SelectionType = sel
        grdTable.SelectiontMultiTable = clsMultiTable.enTableType.tblNo
        ' The first table is used, or "" when the source lists no table names. Nothing is returned
        ' when opening or reading fails.
        Dim tbl As String = If(mimport.TableNames.Count > 0, mimport.TableNames(0), "")
        Return If(mimport.ReadTable(grdTable, tbl), tbl, Nothing)
    End Function

    ''' <summary>
    ''' フィールドの一覧をグリッドに表示(行をレイアウトへドラッグできる)
    ''' </summary>
    Private Sub mnuMultiTable_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuMultiTable.Click
        Dim fn As String = file_name(False, clsFileName.enFileType.MultiTable)
        If fn.Length = 0 Then Return
        ' A field list is shown without touching mimport, and rows are dragged as fields.
        grdTable.SelectionType = ctlFlexGrid.enSelectionType.FreeRow
        grdTable.SelectiontMultiTable = clsMultiTable.enTableType.tblField
        grdTable.DataSource = New clsMultiTable(clsMultiTable.enTableType.tblField, fn).GetDataTable
        table_show()
    End Sub

    ''' <summary>
    ''' マスター表をそのままグリッドに表示(1行目が列名、1列目がキー。セルをレイアウトへドラッグできる)
    ''' </summary>
    Private Sub mnuMasterGrid_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuMasterGrid.Click
        Dim fn As String = file_name(False, clsFileName.enFileType.MasterTable)
        If fn.Length = 0 Then Return
        ' header is False, so the master's name row is loaded as an ordinary grid row; MouseMove
        ' skips it with its row test.
        Dim tbl As String = show_first_table(fn, False, ctlFlexGrid.enSelectionType.FreeCell, New clsLayoutField().MasterTableCodePage) 'フィールドのマスター参照と同じ文字コード
        If tbl Is Nothing Then Return
        ' The table name and file are kept so that dragged cells know their source.
        mmaster_sheet = tbl
        table_show(fn)
    End Sub

    Private Sub grdTable_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles grdTable.MouseMove
        ' Cell drags start only while a master table is shown and the left button is held.
        If mmaster_file Is Nothing OrElse e.Button <> MouseButtons.Left Then Return
        Dim ht As C1.Win.C1FlexGrid.HitTestInfo = grdTable.HitTest(e.X, e.Y)
        If ht.Row < 2 OrElse ht.Column < 1 Then Return '列名の行
        Dim item As New clsMasterItem(mmaster_file, mmaster_sheet, grdTable, ht.Row, ht.Column)
        ' Empty cells (type Null) start no drag; the others are copied as master items.
        If item.Type <> clsMasterItem.enMasterItemType.Null Then grdTable.DoDragDrop(New clsDragDropObject(clsDragDropObject.enDdObject.MasterItem, item), DragDropEffects.Copy)
    End Sub

    Private Sub table_show(Optional ByVal master As String = Nothing)
        mmaster_file = master '表示中のマスター表(セルのドラッグが clsMasterItem になる)
        grdTable.SelectionClear()
        grdTable.Visible = True
    End Sub

    ''' <summary>
    ''' 選択したフィールドにマスター表を設定(キーなどはプロパティで)
    ''' </summary>
    Private Sub mnuMaster_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuMaster.Click
        ' Only the first selected field gets the master table, and its use is switched on at once.
        Dim flds As List(Of clsLayoutField) = selected_fields()
        If flds.Count = 0 Then Return
        Dim fn As String = file_name(False, clsFileName.enFileType.MasterTable)
        If fn.Length = 0 Then Return
        flds(0).MasterTableFullName = fn
        flds(0).MasterTableUse = True
        edited()
    End Sub

    Private Sub mnuErrorList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuErrorList.Click
        Using frm As New frmLabelError
            ' The error list dialog works on the current pattern.
            frm.Label = mlabel
            frm.ShowDialog(Me)
        End Using
    End Sub
#End Region

End Class
End Namespace
