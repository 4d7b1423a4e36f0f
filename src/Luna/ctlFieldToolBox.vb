' A user control that keeps a set of field tool pages, each shown as a tab with its own grid, and
' lets the user add, rename, delete, import, export and save them. A background worker loads the
' pages from files matching Page*<extension> in the folder that clsFileName.MyDocumentsPath gives
' for Folder. It hands each page to the UI thread through Invoke so that add_page builds its tab.
' If nothing loads, a bundled Page00 file from the startup path seeds the box. The list
' mtool_pages and the tab collection are kept parallel by index, and the handlers look pages up by
' the selected tab index. Edits set a page's EditFlag, and the save worker writes only flagged
' pages, picking a free numbered file name for any page that has none.
Imports System.IO

Namespace Luna
Public Class ctlFieldToolBox

    ''' <summary>
    ''' Stem of every page file name: loading searches PAGE_FILE &amp; "*" &amp; extension, and
    ''' saving builds PAGE_FILE plus a two-digit number.
    ''' </summary>
    Private Const PAGE_FILE As String = "Page"          'ページのファイル名

    ''' <summary>
    ''' Sub-folder passed to clsFileName.MyDocumentsPath for both loading and saving, so set Folder
    ''' before calling LoadToolBox.
    ''' </summary>
    Private mfolder_name As String = "FieldToolBox"
    ''' <summary>
    ''' Set in New and appended directly after the file name stem, both in the load search pattern
    ''' and in generated save names.
    ''' </summary>
    Private mfile_ext As String                         'ファイルの拡張子
    ''' <summary>
    ''' Pages in tab order: element i backs tab i, so every addition or removal must touch both this
    ''' list and tabFieldTool.TabPages.
    ''' </summary>
    Private mtool_pages As List(Of clsFieldToolPage) = Nothing '現在のタブを構成するページたち

    Public Sub New()

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        mfile_ext = clsFileName.DefaultDotExt(clsFileName.enFileType.FieldToolPage, True)
        mtool_pages = New List(Of clsFieldToolPage)
    End Sub

    Public Property Folder() As String
        Get
            Return mfolder_name
        End Get
        Set(ByVal value As String)
            mfolder_name = value
        End Set
    End Property

    Public Sub Clear()
        ' Both collections are emptied together so their indexes stay aligned; the pages are
        ' dropped without being saved.
        tabFieldTool.TabPages.Clear()
        mtool_pages = New List(Of clsFieldToolPage)
    End Sub

    Public Sub LoadToolBox()
        Clear()
        ' Clears first because the worker appends to mtool_pages and add_page indexes it by
        ' TabCount. BackgroundWorker refuses a second RunWorkerAsync while a load is still
        ' running.
        threadFileLoad.RunWorkerAsync()
    End Sub

    Private Sub ctlFieldToolBox_Load(sender As Object, e As System.EventArgs) Handles Me.Load

    End Sub

    Private Sub ctlFieldToolBox_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize

        ' Keeps the title bar 16 pixels narrower than the control and stretches the name box to 5
        ' pixels short of the bar's right edge; a 200-wide control gives a 184-wide bar.
        pnTitleBar.Width = Me.Width - 16
        tsCommand.Height = 24
        txtPageName.Width = pnTitleBar.Width - txtPageName.Left - 5
    End Sub

    '
    ' ページの名前を変えたあと移動した場合
    Private Sub tabFieldTool_SelectedIndexChanging(sender As Object, e As C1.Win.C1Command.SelectedIndexChangingEventArgs) Handles tabFieldTool.SelectedIndexChanging

        ' Raised before the selection moves, so SelectedIndex still names the page being left; the
        ' Count check skips tabs that have no page behind them.
        Dim tab As C1.Win.C1Command.C1DockingTab = CType(sender, C1.Win.C1Command.C1DockingTab)
        Dim tabname As String = txtPageName.Text
        With tab
            ' Stores the typed name on the page being left. TextChanged already sets the tab
            ' caption, page.Text and EditFlag as the name is typed.
            If .SelectedIndex >= 0 AndAlso tabname.Length > 0 AndAlso mtool_pages.Count > .SelectedIndex AndAlso mtool_pages(.SelectedIndex).Text <> tabname Then
                mtool_pages(.SelectedIndex).Text = tabname
                mtool_pages(.SelectedIndex).EditFlag = True
                .TabPages(.SelectedIndex).Text = tabname
            End If
        End With

    End Sub

    '
    ' タブを変えたらタブ名とページの名前を
    Private Sub tabFieldTool_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles tabFieldTool.SelectedIndexChanged

        ' Raised after the move. Copying the name into txtPageName raises TextChanged, but because
        ' the text then equals page.Text, no edit is flagged.
        Dim tab As C1.Win.C1Command.C1DockingTab = CType(sender, C1.Win.C1Command.C1DockingTab)
        With tab
            If .SelectedIndex >= 0 AndAlso mtool_pages.Count > .SelectedIndex Then
                txtPageName.Text = mtool_pages(.SelectedIndex).Text
            End If
        End With

    End Sub

    '
    ' 名前の変更
    Private Sub txtPageName_TextChanged(sender As Object, e As System.EventArgs) Handles txtPageName.TextChanged

        ' Each keystroke renames the current tab and its page at once; an empty box is ignored, so
        ' a page never takes an empty name.
        Dim ns As TextBox = CType(sender, TextBox)
        If ns.Text.Length <= 0 Then Exit Sub
        With tabFieldTool
            Dim index As Integer = .SelectedIndex
            Dim page As clsFieldToolPage = mtool_pages(index)
            If page.Text <> ns.Text Then
                .TabPages(index).Text = ns.Text
                page.Text = ns.Text
                page.EditFlag = True    ' 編集中
            End If
        End With

    End Sub
    '
    '　新しいツールページを追加する
    ' このあと分類をひとつ追加して終わり
    Private Sub mnuAddPage_Click(sender As System.Object, e As System.EventArgs) Handles mnuAddPage.Click

        Dim page As New clsFieldToolPage
        Dim item As clsFieldToolItem
        ' A new page starts with one category item so its grid has a first row.
        item = New clsFieldToolItem(clsFieldToolItem.enToolItemType.Category, clsMessage.Text("分類"))
        page.Items.Add(item)
        ' Must come before add_page, which looks the page up at mtool_pages(TabCount); add_page
        ' then names and selects the tab, and that name goes into the name box.
        mtool_pages.Add(page)
        Me.txtPageName.Text = add_page(page).Text

    End Sub

    Private Sub mnuDeletePage_Click(sender As System.Object, e As System.EventArgs) Handles mnuDeletePage.Click

        Dim index As Integer = tabFieldTool.SelectedIndex
        ' At least one page must remain, so the request is refused before any confirmation when
        ' only one page exists.
        If mtool_pages.Count < 2 Then
            MsgBox(clsMessage.Text("全てのページを削除することはできません"), MsgBoxStyle.Critical)
            Exit Sub
        End If
        Dim page As clsFieldToolPage = mtool_pages(index)
        Dim msg As String = String.Format(clsMessage.Text("このページ [{0}] を削除しますか"), page.Text)
        If MsgBox(msg, MsgBoxStyle.Critical + MsgBoxStyle.OkCancel) <> MsgBoxResult.Ok Then Exit Sub


        Try
            ' The file is removed first so the page does not come back on the next load; a page
            ' that was never saved has an empty FileName and no file. A failure at any step ends
            ' the handler without a message.
            If page.FileName.Length > 0 Then
                File.Delete(page.FileName)
            End If
            With tabFieldTool
                Dim selected As Integer = .SelectedIndex
                ' Selection moves to tab 0 before removal and then to the left neighbour: deleting
                ' tab 2 of 4 ends on tab 1, and deleting tab 0 stays on the new tab 0.
                .SelectedIndex = 0
                tabFieldTool.TabPages.RemoveAt(index)
                mtool_pages.RemoveAt(index)
                If selected > 0 Then .SelectedIndex = selected - 1
                txtPageName.Text = mtool_pages(.SelectedIndex).Text
            End With

        Catch ex As Exception

        End Try

    End Sub

    Private Sub mnuAddCategory_Click(sender As System.Object, e As System.EventArgs) Handles mnuAddCategory.Click

        Dim index As Integer = tabFieldTool.SelectedIndex
        Dim page As clsFieldToolPage = mtool_pages(index)

        Dim item As clsFieldToolItem

        ' The new category is numbered one past the current item count, so a page with three items
        ' gets number 4.
        item = New clsFieldToolItem(clsFieldToolItem.enToolItemType.Category, String.Format(clsMessage.Text("分類{0}"), page.Items.Count + 1))
        page.Items.Add(item)

        ' Refreshes the grid from Items, then puts the cursor on column 1 of the new last row and
        ' starts editing so the user can type the name at once.
        With page.Grid
            .UpdatePage()
            .Col = 1
            .Row = page.Items.Count - 1
            .StartEditing()
            page.EditFlag = True
        End With

    End Sub

    Private Sub mnuDeleteCategory_Click(sender As System.Object, e As System.EventArgs) Handles mnuDeleteCategory.Click

        With tabFieldTool
            If .SelectedIndex >= 0 Then
                Dim tool_page As clsFieldToolPage = mtool_pages(.SelectedIndex)
                ' Works from the grid's current row, which must be a category. The loop removes
                ' that row and every following item until the page's indexer yields Nothing or the
                ' next category. For items [Cat A, x, y, Cat B], deleting row 0 leaves only Cat B
                ' at row 0. Each removal is made in both Items and the grid so rows stay aligned.
                Dim row_index As Integer = tool_page.Grid.Row
                Dim item As clsFieldToolItem = tool_page(row_index)
                If item.Type <> clsFieldToolItem.enToolItemType.Category Then Exit Sub
                Dim msg As String = String.Format(clsMessage.Text("分類 <{0}> に含まれる項目を全て削除しますか"), item.Text)
                If MsgBox(msg, MsgBoxStyle.OkCancel + MsgBoxStyle.Information) <> MsgBoxResult.Ok Then Exit Sub
                ' itemを包含する分類を消す
                Do
                    tool_page.Items.RemoveAt(row_index)                 'Datasourceから削除
                    tool_page.Grid.Rows.Remove(row_index)               'グリッドから削除
                Loop While tool_page(row_index) IsNot Nothing AndAlso tool_page(row_index).Type <> clsFieldToolItem.enToolItemType.Category
                tool_page.EditFlag = True
            End If
        End With

    End Sub
    '
    ' 分類名の変更 
    ' 分類を選択された状態で右クリックし、メニューから選択された場合
    Private Sub mnuRenameCatrgory_Click(sender As System.Object, e As System.EventArgs) Handles mnuRenameCatrgory.Click

        With tabFieldTool
            If .SelectedIndex >= 0 Then
                Dim tool_page As clsFieldToolPage = mtool_pages(.SelectedIndex)
                ' Editing starts only when column 1, the column where mnuAddCategory_Click edits a
                ' new category's name, is current.
                If tool_page.Grid.Col = 1 Then
                    tool_page.Grid.StartEditing()
                End If
            End If
        End With

    End Sub

    ' 分類の開開
    '  
    Private Sub mnuExpandCategory_Click(sender As System.Object, e As System.EventArgs) Handles mnuExpandCategory.Click, mnuFoldCategory.Click

        ' One handler serves both menu items; the sender decides whether categories are expanded
        ' or folded.
        Dim expand As Boolean = (sender Is mnuExpandCategory)
        With tabFieldTool
            If .SelectedIndex >= 0 Then
                Dim tool_page As clsFieldToolPage = mtool_pages(.SelectedIndex)
                tool_page.Grid.CategoryExpand(expand)
            End If
        End With

    End Sub

    ' ページごとのエキスポート
    Private Sub mnuExportPage_Click(sender As System.Object, e As System.EventArgs) Handles mnuExportPage.Click

        Dim dlg As New SaveFileDialog
        With dlg
            .Title = clsMessage.Text("このページの内容をファイルに出力")
            .DefaultExt = clsFileName.DefaultExt(clsFileName.enFileType.FieldToolPage, True)
            If .ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
            ' The page's own FileName is restored after SavePage so later saves keep going to the
            ' toolbox folder, not to the export target.
            Dim fn As String = mtool_pages(tabFieldTool.SelectedIndex).FileName ' 出力先をページのファイルにしない
            mtool_pages(tabFieldTool.SelectedIndex).SavePage(.FileName)
            mtool_pages(tabFieldTool.SelectedIndex).FileName = fn
        End With
    End Sub
    '
    ' ページのインポート
    Private Sub mnuImportPage_Click(sender As System.Object, e As System.EventArgs) Handles mnuImportPage.Click

        Dim dlg As New OpenFileDialog
        With dlg
            .Title = clsMessage.Text("新しいページを追加してファイルから読込")
            .DefaultExt = clsFileName.DefaultExt(clsFileName.enFileType.FieldToolPage, True)
            If .ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
            Dim page As clsFieldToolPage = clsFieldToolPage.LoadPage(.FileName)
            ' With an empty FileName the save worker gives the page a fresh numbered file in the
            ' toolbox folder, and EditFlag makes the next Save All write it.
            page.FileName = "" : page.EditFlag = True ' 読込元でなくツールボックスのフォルダに保存
            mtool_pages.Add(page)
            Me.txtPageName.Text = add_page(page).Text
        End With

    End Sub

    ' すべて保存する
    Private Sub mnuSaveAll_Click(sender As System.Object, e As System.EventArgs) Handles mnuSaveAll.Click

        ' A click during a running save is simply dropped, because the worker cannot be started
        ' twice.
        If Not threadFileSave.IsBusy Then   ' 実行中であればなし
            threadFileSave.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' Builds the tab for the page at mtool_pages(TabCount), so the caller must append the page
    ''' just before calling. An unnamed page gets a one-based number, so the fourth tab is numbered
    ''' 4. On the first tab the title bar is sized to end one pixel above the tab page. Selecting
    ''' the new tab at the end raises the selection events.
    ''' </summary>
    Private Function add_page(ByVal toolpage As clsFieldToolPage) As C1.Win.C1Command.C1DockingTabPage

        Dim tabpage As New C1.Win.C1Command.C1DockingTabPage
        Dim page_name As String = ""
        Dim index As Integer
        With tabFieldTool
            index = .TabCount
            page_name = mtool_pages(index).Text
            If page_name.Length = 0 Then
                page_name = String.Format(clsMessage.Text("ページ{0}"), index + 1)
                mtool_pages(index).Text = page_name
            End If
            With tabpage
                ' The control name comes from the index, e.g. tabPageFieldTool3 for the fourth
                ' tab.
                .Name = "tabPageFieldTool" & Format(index, "")
                .TabVisible = True
                .Text = page_name
            End With
            .TabPages.Add(tabpage)
            new_grid(tabpage, toolpage)
            If index = 0 Then
                pnTitleBar.Height = tabpage.Top - 1
            End If
            .SelectedIndex = .TabCount - 1
        End With
        Return tabpage

    End Function

    ''' <summary>
    ''' Creates a read-only, row-select grid with two columns and no fixed rows or columns, filling
    ''' the tab. It links the grid and the page both ways through page.Grid and grid.ToolPage, then
    ''' fills it with UpdatePage. BeginUpdate and EndUpdate bracket the setup so the grid paints
    ''' once.
    ''' </summary>
    Private Function new_grid(ByVal tabpage As C1.Win.C1Command.C1DockingTabPage, ByVal toolpage As clsFieldToolPage) As ctlFieldToolGrid

        Dim grd As New ctlFieldToolGrid
        With grd
            .BeginUpdate()
            .Name = "grd" & Format(tabpage.Text, "")
            .DragMode = C1.Win.C1FlexGrid.DragModeEnum.Manual
            .DropMode = C1.Win.C1FlexGrid.DropModeEnum.Manual
            .AutoResize = False
            .AllowAddNew = False
            .AllowDelete = False
            .AllowEditing = False
            .AllowResizing = C1.Win.C1FlexGrid.AllowResizingEnum.None
            .AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
            .AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
            .ScrollBars = ScrollBars.Vertical
            .BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None
            .SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row
            .FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None
            .HighLight = C1.Win.C1FlexGrid.HighLightEnum.Never
            .ExtendLastCol = True       ' 最後の列を拡張する
            With .Styles.Normal
                .Border.Direction = C1.Win.C1FlexGrid.BorderDirEnum.Horizontal
                .Border.Width = 1
            End With

            toolpage.Grid = grd
            .ToolPage = toolpage

            .Rows.Fixed = 0
            .Cols.Fixed = 0
            .Rows.Count = 0
            .Cols.Count = 2
            .Dock = DockStyle.Fill
            .DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw
            tabpage.Controls.Add(grd)

            .UpdatePage()
            .EndUpdate()

        End With
        Return grd

    End Function

    '
    ' ページの内容を読み込む

    Private Delegate Sub load_page_deligate(ByVal page As clsFieldToolPage)

    ''' <summary>
    ''' Runs on a worker thread and reads the files in sorted name order, so tab order follows file
    ''' names (Page00 before Page01). Each page is added to mtool_pages before Invoke runs add_page
    ''' on the UI thread, which finds it at that index. A missing folder or an empty match leaves
    ''' the list empty for RunWorkerCompleted.
    ''' </summary>
    Private Sub threadFileLoad_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles threadFileLoad.DoWork

        Dim dir_name As String = clsFileName.MyDocumentsPath(mfolder_name)
        If Not Directory.Exists(dir_name) Then Exit Sub
        Dim file_list As String() = Directory.GetFiles(dir_name, PAGE_FILE & "*" & mfile_ext)
        If file_list.Length <= 0 Then Exit Sub
        Array.Sort(file_list)
        Dim deligate_new_page As New load_page_deligate(AddressOf load_page)
        For Each fname As String In file_list
            Dim page As clsFieldToolPage = clsFieldToolPage.LoadPage(fname)
            mtool_pages.Add(page)
            Me.Invoke(deligate_new_page, New Object() {page})
        Next

    End Sub

    Private Sub threadFileLoad_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles threadFileLoad.RunWorkerCompleted

        ' When nothing loaded, one page is seeded from Page00 in the application folder. Clearing
        ' FileName and setting EditFlag make Save All write it into the user folder rather than
        ' over the bundled file.
        If mtool_pages.Count = 0 Then
            Dim fn As String = Path.Combine(Application.StartupPath, PAGE_FILE & "00" & mfile_ext)
            Dim toolpage As clsFieldToolPage = clsFieldToolPage.LoadPage(fn)
            toolpage.FileName = ""
            toolpage.EditFlag = True
            mtool_pages.Add(toolpage)
            add_page(toolpage)
        End If
        tabFieldTool.SelectedIndex = 0

        ' Enabled here, once loading has finished and the tabs exist.
        tsBtnMenu.Enabled = True

    End Sub

    '
    ' データの読込に成功した場合にツールページを追加する
    Private Sub load_page(ByVal page As clsFieldToolPage)
        ' Target of the Invoke in the load worker, so add_page and its tab changes run on the UI
        ' thread.
        add_page(page)
    End Sub

    '
    ' バックグラウンドスレッドによるデータ保存
    Private Sub threadFileSave_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles threadFileSave.DoWork

        Dim dir_name As String = clsFileName.MyDocumentsPath(mfolder_name)
        ' The folder is created on first save; if that fails, a message is shown and nothing is
        ' saved.
        If Not Directory.Exists(dir_name) Then
            Try
                Directory.CreateDirectory(dir_name)
            Catch ex As Exception
                MsgBox(clsMessage.Text("ツールボックスデータ保存先のフォルダを作成できません") & vbCrLf & dir_name, MsgBoxStyle.Critical)
                Exit Sub
            End Try
        End If
        Dim file_index As Integer = 0
        ' Walks an array copy of the page list rather than the list itself.
        For Each page As clsFieldToolPage In mtool_pages.ToArray()
            With page
                If .EditFlag Then
                    ' Cleared before writing so an edit made during the save sets the flag again;
                    ' a failed SavePage restores the flag so the page is retried on the next save.
                    .EditFlag = False       ' 書く直前に書き込む
                    Dim fname As String = page.FileName
                    ' Pages without a file take the first free PageNN name, and file_index carries
                    ' over between pages. If Page00 and Page01 exist, the first new page gets
                    ' Page02 and the next one starts checking at Page03.
                    While fname.Length = 0
                        fname = Path.Combine(dir_name, PAGE_FILE & Format(file_index, "00") & mfile_ext)
                        file_index += 1
                        If Not File.Exists(fname) Then Exit While
                        fname = ""
                    End While
                    If Not .SavePage(fname) Then .EditFlag = True
                End If
            End With
        Next


    End Sub

    Private Sub threadFileSave_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles threadFileSave.RunWorkerCompleted

    End Sub
    '
    ' メインボタンのドロップダウンの状態をアクティブ項目に合わせる
    Private Sub tsBtnMenu_DropDownOpening(sender As System.Object, e As System.EventArgs) Handles tsBtnMenu.DropDownOpening

        ' Before the menu opens, rename and delete are enabled and named after the category only
        ' when the current cell is column 1 of a category row. Otherwise both are disabled with a
        ' tooltip asking the user to select a category name.
        With tabFieldTool
            If .SelectedIndex >= 0 Then
                Dim tool_page As clsFieldToolPage = mtool_pages(.SelectedIndex)
                With tool_page
                    If .Grid.Col = 1 AndAlso .Grid.Row >= 0 AndAlso .Item(.Grid.Row).Type = clsFieldToolItem.enToolItemType.Category Then
                        Dim name As String = .Item(.Grid.Row).Text
                        With mnuRenameCatrgory
                            .Text = String.Format(clsMessage.Text("分類名<{0}>を変更"), name)
                            .Enabled = True
                        End With
                        With mnuDeleteCategory
                            .Text = String.Format(clsMessage.Text("分類<{0}>を削除"), name)
                            .Enabled = True
                        End With
                    Else
                        With mnuRenameCatrgory
                            .Text = clsMessage.Text("分類名を変更")
                            .ToolTipText = clsMessage.Text("分類名を選択してください")
                            .Enabled = False
                        End With
                        With mnuDeleteCategory
                            .Text = clsMessage.Text("分類を削除")
                            .ToolTipText = clsMessage.Text("分類名を選択してください")
                            .Enabled = False
                        End With
                    End If
                End With
            End If
        End With

    End Sub

End Class
End Namespace
