Namespace Luna
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits clsBaseForm

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenBlock = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveBlock = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUndo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectRev = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAlignLeft = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAlignCenter = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAlignRight = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAlignTop = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAlignMiddle = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAlignBottom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSpaceV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSpaceH = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPropLabel = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPropFace = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPropPrinter = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrinterDefault = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrintMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrint = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrintDirect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrintSetting = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrintSettingOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrintSettingSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSheet = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSheetSetting = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSheetOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSheetSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSheetImage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSheetPrint = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSheetPreview = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuData = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImport = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMaster = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMasterGrid = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMultiTable = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuErrorList = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsMain = New Luna.ctlToolStrip()
        Me.tsNew = New System.Windows.Forms.ToolStripButton()
        Me.tsOpen = New System.Windows.Forms.ToolStripButton()
        Me.tsSave = New System.Windows.Forms.ToolStripButton()
        Me.tsPrint = New System.Windows.Forms.ToolStripButton()
        Me.tsFont = New Luna.ToolStripFontDropDown()
        Me.tsColor = New Luna.ToolStripColorDropDown()
        Me.tsZoom = New Luna.ctlSlider()
        Me.pnSide = New Luna.ctlPanel()
        Me.tbxField = New Luna.ctlFieldToolBox()
        Me.grdProperty = New Luna.ctlPropertyGrid_test()
        Me.lvPattern = New Luna.ctlListView()
        Me.ilThumbnail = New System.Windows.Forms.ImageList(Me.components)
        Me.grdTable = New Luna.ctlFlexGrid()
        Me.pnView = New System.Windows.Forms.Panel()
        Me.pnScroll = New System.Windows.Forms.Panel()
        Me.layMain = New Luna.ctlLayout()
        Me.hsRuler = New Luna.ctlHVscale()
        Me.vsRuler = New Luna.ctlHVscale()
        Me.mnuMain.SuspendLayout()
        Me.tsMain.SuspendLayout()
        Me.pnSide.SuspendLayout()
        Me.pnView.SuspendLayout()
        Me.pnScroll.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuEdit, Me.mnuView, Me.mnuPrintMenu, Me.mnuSheet, Me.mnuData})
        Me.mnuMain.Name = "mnuMain"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNew, Me.mnuOpen, Me.mnuSave, Me.mnuSaveAs, New System.Windows.Forms.ToolStripSeparator(), Me.mnuOpenBlock, Me.mnuSaveBlock, New System.Windows.Forms.ToolStripSeparator(), Me.mnuWings, New System.Windows.Forms.ToolStripSeparator(), Me.mnuExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Text = "ファイル(&F)"
        Me.mnuNew.Name = "mnuNew"
        Me.mnuNew.Text = "新規作成"
        Me.mnuOpen.Name = "mnuOpen"
        Me.mnuOpen.Text = "開く..."
        Me.mnuSave.Name = "mnuSave"
        Me.mnuSave.Text = "上書き保存"
        Me.mnuSaveAs.Name = "mnuSaveAs"
        Me.mnuSaveAs.Text = "名前を付けて保存..."
        Me.mnuOpenBlock.Name = "mnuOpenBlock"
        Me.mnuOpenBlock.Text = "ブロックを開く..."
        Me.mnuSaveBlock.Name = "mnuSaveBlock"
        Me.mnuSaveBlock.Text = "ブロックとして保存..."
        Me.mnuWings.Name = "mnuWings"
        Me.mnuWings.Text = "Wingsファイルの変換..."
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Text = "終了"
        '
        'mnuEdit
        '
        Me.mnuEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuUndo, New System.Windows.Forms.ToolStripSeparator(), Me.mnuSelectAll, Me.mnuSelectRev, Me.mnuDelete, New System.Windows.Forms.ToolStripSeparator(), Me.mnuAlignLeft, Me.mnuAlignCenter, Me.mnuAlignRight, Me.mnuAlignTop, Me.mnuAlignMiddle, Me.mnuAlignBottom, New System.Windows.Forms.ToolStripSeparator(), Me.mnuSpaceV, Me.mnuSpaceH})
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Text = "編集(&E)"
        Me.mnuUndo.Name = "mnuUndo"
        Me.mnuUndo.Text = "元に戻す"
        Me.mnuSelectAll.Name = "mnuSelectAll"
        Me.mnuSelectAll.Text = "すべて選択"
        Me.mnuSelectRev.Name = "mnuSelectRev"
        Me.mnuSelectRev.Text = "選択の反転"
        Me.mnuDelete.Name = "mnuDelete"
        Me.mnuDelete.Text = "削除"
        Me.mnuAlignLeft.Name = "mnuAlignLeft"
        Me.mnuAlignLeft.Tag = Luna.clsLayoutFormat.enAlignment.LeftCenter
        Me.mnuAlignLeft.Text = "左揃え"
        Me.mnuAlignCenter.Name = "mnuAlignCenter"
        Me.mnuAlignCenter.Tag = Luna.clsLayoutFormat.enAlignment.CenterCenter
        Me.mnuAlignCenter.Text = "左右中央揃え"
        Me.mnuAlignRight.Name = "mnuAlignRight"
        Me.mnuAlignRight.Tag = Luna.clsLayoutFormat.enAlignment.RightCenter
        Me.mnuAlignRight.Text = "右揃え"
        Me.mnuAlignTop.Name = "mnuAlignTop"
        Me.mnuAlignTop.Tag = Luna.clsLayoutFormat.enAlignment.CenterTop
        Me.mnuAlignTop.Text = "上揃え"
        Me.mnuAlignMiddle.Name = "mnuAlignMiddle"
        Me.mnuAlignMiddle.Tag = Luna.clsLayoutFormat.enAlignment.CenterCenter
        Me.mnuAlignMiddle.Text = "上下中央揃え"
        Me.mnuAlignBottom.Name = "mnuAlignBottom"
        Me.mnuAlignBottom.Tag = Luna.clsLayoutFormat.enAlignment.CenterBottom
        Me.mnuAlignBottom.Text = "下揃え"
        Me.mnuSpaceV.Name = "mnuSpaceV"
        Me.mnuSpaceV.Text = "縦間隔揃え..."
        Me.mnuSpaceH.Name = "mnuSpaceH"
        Me.mnuSpaceH.Text = "横間隔揃え..."
        '
        'mnuView
        '
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPropLabel, Me.mnuPropFace, Me.mnuPropPrinter, New System.Windows.Forms.ToolStripSeparator(), Me.mnuPrinterDefault})
        Me.mnuView.Name = "mnuView"
        Me.mnuView.Text = "プロパティ(&R)"
        Me.mnuPropLabel.Name = "mnuPropLabel"
        Me.mnuPropLabel.Text = "パターン"
        Me.mnuPropFace.Name = "mnuPropFace"
        Me.mnuPropFace.Text = "面"
        Me.mnuPropPrinter.Name = "mnuPropPrinter"
        Me.mnuPropPrinter.Text = "プリンター"
        Me.mnuPrinterDefault.Name = "mnuPrinterDefault"
        Me.mnuPrinterDefault.Text = "プリンター設定を既定にする"
        '
        'mnuPrintMenu
        '
        Me.mnuPrintMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPrint, Me.mnuPrintDirect, New System.Windows.Forms.ToolStripSeparator(), Me.mnuPrintSetting, Me.mnuPrintSettingOpen, Me.mnuPrintSettingSave})
        Me.mnuPrintMenu.Name = "mnuPrintMenu"
        Me.mnuPrintMenu.Text = "印刷(&P)"
        Me.mnuPrint.Name = "mnuPrint"
        Me.mnuPrint.Text = "印刷..."
        Me.mnuPrintDirect.Name = "mnuPrintDirect"
        Me.mnuPrintDirect.Text = "プリンターへ直接出力"
        Me.mnuPrintSetting.Name = "mnuPrintSetting"
        Me.mnuPrintSetting.Text = "印刷設定"
        Me.mnuPrintSettingOpen.Name = "mnuPrintSettingOpen"
        Me.mnuPrintSettingOpen.Text = "印刷設定を開く..."
        Me.mnuPrintSettingSave.Name = "mnuPrintSettingSave"
        Me.mnuPrintSettingSave.Text = "印刷設定を保存..."
        '
        'mnuSheet
        '
        Me.mnuSheet.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSheetSetting, Me.mnuSheetOpen, Me.mnuSheetSave, New System.Windows.Forms.ToolStripSeparator(), Me.mnuSheetImage, Me.mnuSheetPrint, Me.mnuSheetPreview})
        Me.mnuSheet.Name = "mnuSheet"
        Me.mnuSheet.Text = "版(&S)"
        Me.mnuSheetSetting.Name = "mnuSheetSetting"
        Me.mnuSheetSetting.Text = "版の設定"
        Me.mnuSheetOpen.Name = "mnuSheetOpen"
        Me.mnuSheetOpen.Text = "版を開く..."
        Me.mnuSheetSave.Name = "mnuSheetSave"
        Me.mnuSheetSave.Text = "版を保存..."
        Me.mnuSheetImage.Name = "mnuSheetImage"
        Me.mnuSheetImage.Text = "画像ファイルへ出力..."
        Me.mnuSheetPrint.Name = "mnuSheetPrint"
        Me.mnuSheetPrint.Text = "版の印刷"
        Me.mnuSheetPreview.Name = "mnuSheetPreview"
        Me.mnuSheetPreview.Text = "版のプレビュー"
        '
        'mnuData
        '
        Me.mnuData.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuImport, Me.mnuMaster, Me.mnuMasterGrid, Me.mnuMultiTable, New System.Windows.Forms.ToolStripSeparator(), Me.mnuErrorList})
        Me.mnuData.Name = "mnuData"
        Me.mnuData.Text = "データ(&D)"
        Me.mnuImport.Name = "mnuImport"
        Me.mnuImport.Text = "差込データを開く..."
        Me.mnuMaster.Name = "mnuMaster"
        Me.mnuMaster.Text = "マスター表を参照..."
        Me.mnuMasterGrid.Name = "mnuMasterGrid"
        Me.mnuMasterGrid.Text = "マスター表を開く..."
        Me.mnuMultiTable.Name = "mnuMultiTable"
        Me.mnuMultiTable.Text = "マルチテーブルを開く..."
        Me.mnuErrorList.Name = "mnuErrorList"
        Me.mnuErrorList.Text = "エラー一覧..."
        '
        'tsMain
        '
        Me.tsMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsNew, Me.tsOpen, Me.tsSave, Me.tsPrint, New System.Windows.Forms.ToolStripSeparator(), Me.tsFont, Me.tsColor, Me.tsZoom})
        Me.tsMain.Name = "tsMain"
        Me.tsNew.Name = "tsNew"
        Me.tsNew.Text = "新規"
        Me.tsOpen.Name = "tsOpen"
        Me.tsOpen.Text = "開く"
        Me.tsSave.Name = "tsSave"
        Me.tsSave.Text = "保存"
        Me.tsPrint.Name = "tsPrint"
        Me.tsPrint.Text = "印刷"
        Me.tsFont.Name = "tsFont"
        Me.tsFont.Text = "フォント"
        Me.tsColor.Name = "tsColor"
        Me.tsColor.Text = "文字色"
        Me.tsZoom.Name = "tsZoom"
        Me.tsZoom.Text = "拡大"
        '
        'pnSide
        '
        Me.pnSide.Controls.Add(Me.tbxField)
        Me.pnSide.Controls.Add(Me.grdProperty)
        Me.pnSide.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnSide.Name = "pnSide"
        Me.pnSide.PanelShow = True
        Me.pnSide.Text = "フィールド"
        Me.pnSide.Width = 280
        Me.tbxField.Dock = System.Windows.Forms.DockStyle.Top
        Me.tbxField.Height = 240
        Me.tbxField.Name = "tbxField"
        Me.grdProperty.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdProperty.Name = "grdProperty"
        '
        'lvPattern
        '
        Me.lvPattern.Dock = System.Windows.Forms.DockStyle.Left
        Me.lvPattern.LargeImageList = Me.ilThumbnail
        Me.lvPattern.Name = "lvPattern"
        Me.lvPattern.Width = 150
        Me.ilThumbnail.ColorDepth = System.Windows.Forms.ColorDepth.Depth24Bit
        Me.ilThumbnail.ImageSize = New System.Drawing.Size(96, 64)
        '
        'grdTable
        '
        Me.grdTable.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.grdTable.Height = 160
        Me.grdTable.Name = "grdTable"
        Me.grdTable.Visible = False
        '
        'pnView
        '
        Me.pnView.Controls.Add(Me.pnScroll)
        Me.pnView.Controls.Add(Me.vsRuler)
        Me.pnView.Controls.Add(Me.hsRuler)
        Me.pnView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnView.Name = "pnView"
        Me.pnScroll.AutoScroll = True
        Me.pnScroll.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pnScroll.Controls.Add(Me.layMain)
        Me.pnScroll.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnScroll.Name = "pnScroll"
        Me.layMain.LayoutAutosize = False
        Me.layMain.Location = New System.Drawing.Point(0, 0)
        Me.layMain.Name = "layMain"
        Me.hsRuler.Dock = System.Windows.Forms.DockStyle.Top
        Me.hsRuler.BackColor = System.Drawing.Color.White
        Me.hsRuler.ForeColor = System.Drawing.Color.Black
        Me.hsRuler.Name = "hsRuler"
        Me.hsRuler.ScaleAlignment = System.Drawing.ContentAlignment.BottomCenter
        Me.hsRuler.ScaleLineColor = System.Drawing.Color.Black
        Me.hsRuler.ScaleTextAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.hsRuler.ScaleMarginHead = 24
        Me.hsRuler.ScaleStep = 1
        Me.vsRuler.Dock = System.Windows.Forms.DockStyle.Left
        Me.vsRuler.BackColor = System.Drawing.Color.White
        Me.vsRuler.ForeColor = System.Drawing.Color.Black
        Me.vsRuler.Name = "vsRuler"
        Me.vsRuler.ScaleAlignment = System.Drawing.ContentAlignment.MiddleRight
        Me.vsRuler.ScaleLineColor = System.Drawing.Color.Black
        Me.vsRuler.ScaleTextAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.vsRuler.ScaleStep = 1
        Me.vsRuler.ScaleStyle = Luna.ctlHVscale.enScaleStyle.Vertical
        Me.vsRuler.Width = 24
        '
        'frmMain
        '
        Me.Controls.Add(Me.pnView)
        Me.Controls.Add(Me.grdTable)
        Me.Controls.Add(Me.lvPattern)
        Me.Controls.Add(Me.pnSide)
        Me.Controls.Add(Me.tsMain)
        Me.Controls.Add(Me.mnuMain)
        Me.MainMenuStrip = Me.mnuMain
        resources.ApplyResources(Me, "$this")
        Me.Name = "frmMain"
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.tsMain.ResumeLayout(False)
        Me.tsMain.PerformLayout()
        Me.pnSide.ResumeLayout(False)
        Me.pnScroll.ResumeLayout(False)
        Me.pnView.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveAs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenBlock As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveBlock As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUndo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelectRev As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAlignLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAlignCenter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAlignRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAlignTop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAlignMiddle As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAlignBottom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSpaceV As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSpaceH As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPropLabel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPropFace As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPropPrinter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrinterDefault As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrintMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrintDirect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrintSetting As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrintSettingOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrintSettingSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSheet As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSheetSetting As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSheetOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSheetSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSheetImage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSheetPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSheetPreview As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuData As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMaster As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMasterGrid As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMultiTable As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuErrorList As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsMain As Luna.ctlToolStrip
    Friend WithEvents tsNew As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsOpen As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsPrint As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsFont As Luna.ToolStripFontDropDown
    Friend WithEvents tsColor As Luna.ToolStripColorDropDown
    Friend WithEvents tsZoom As Luna.ctlSlider
    Friend WithEvents pnSide As Luna.ctlPanel
    Friend WithEvents tbxField As Luna.ctlFieldToolBox
    Friend WithEvents grdProperty As Luna.ctlPropertyGrid_test
    Friend WithEvents lvPattern As Luna.ctlListView
    Friend WithEvents ilThumbnail As System.Windows.Forms.ImageList
    Friend WithEvents grdTable As Luna.ctlFlexGrid
    Friend WithEvents pnView As System.Windows.Forms.Panel
    Friend WithEvents pnScroll As System.Windows.Forms.Panel
    Friend WithEvents layMain As Luna.ctlLayout
    Friend WithEvents hsRuler As Luna.ctlHVscale
    Friend WithEvents vsRuler As Luna.ctlHVscale
End Class
End Namespace
