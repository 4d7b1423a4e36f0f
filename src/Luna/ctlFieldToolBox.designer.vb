Namespace Luna
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlFieldToolBox
    Inherits System.Windows.Forms.UserControl

    'UserControl1 がコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlFieldToolBox))
        Me.pnTitleBar = New System.Windows.Forms.Panel()
        Me.tsCommand = New System.Windows.Forms.ToolStrip()
        Me.tsBtnMenu = New System.Windows.Forms.ToolStripDropDownButton()
        Me.mnuAddPage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeletePage = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRenameCatrgory = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddCategory = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteCategory = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFoldCategory = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExpandCategory = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExportImport = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExportPage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportPage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtPageName = New System.Windows.Forms.TextBox()
        Me.lblPageName = New System.Windows.Forms.Label()
        Me.ToolStripLabel1 = New System.Windows.Forms.ToolStripLabel()
        Me.tabFieldTool = New C1.Win.C1Command.C1DockingTab()
        Me.tabPageFieldTool0 = New C1.Win.C1Command.C1DockingTabPage()
        Me.threadFileLoad = New System.ComponentModel.BackgroundWorker()
        Me.threadFileSave = New System.ComponentModel.BackgroundWorker()
        Me.pnTitleBar.SuspendLayout()
        Me.tsCommand.SuspendLayout()
        CType(Me.tabFieldTool, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabFieldTool.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnTitleBar
        '
        resources.ApplyResources(Me.pnTitleBar, "pnTitleBar")
        Me.pnTitleBar.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.pnTitleBar.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnTitleBar.Controls.Add(Me.tsCommand)
        Me.pnTitleBar.Controls.Add(Me.txtPageName)
        Me.pnTitleBar.Controls.Add(Me.lblPageName)
        Me.pnTitleBar.ForeColor = System.Drawing.SystemColors.ControlText
        Me.pnTitleBar.Name = "pnTitleBar"
        '
        'tsCommand
        '
        Me.tsCommand.AllowMerge = False
        resources.ApplyResources(Me.tsCommand, "tsCommand")
        Me.tsCommand.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.tsCommand.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsCommand.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsCommand.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsBtnMenu})
        Me.tsCommand.Name = "tsCommand"
        '
        'tsBtnMenu
        '
        Me.tsBtnMenu.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsBtnMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAddPage, Me.mnuDeletePage, Me.ToolStripSeparator2, Me.mnuRenameCatrgory, Me.mnuAddCategory, Me.mnuDeleteCategory, Me.ToolStripSeparator3, Me.mnuFoldCategory, Me.mnuExpandCategory, Me.ToolStripSeparator1, Me.mnuExportImport, Me.mnuSaveAll})
        resources.ApplyResources(Me.tsBtnMenu, "tsBtnMenu")
        Me.tsBtnMenu.Name = "tsBtnMenu"
        '
        'mnuAddPage
        '
        Me.mnuAddPage.Name = "mnuAddPage"
        resources.ApplyResources(Me.mnuAddPage, "mnuAddPage")
        '
        'mnuDeletePage
        '
        Me.mnuDeletePage.Name = "mnuDeletePage"
        resources.ApplyResources(Me.mnuDeletePage, "mnuDeletePage")
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        resources.ApplyResources(Me.ToolStripSeparator2, "ToolStripSeparator2")
        '
        'mnuRenameCatrgory
        '
        Me.mnuRenameCatrgory.Name = "mnuRenameCatrgory"
        resources.ApplyResources(Me.mnuRenameCatrgory, "mnuRenameCatrgory")
        '
        'mnuAddCategory
        '
        Me.mnuAddCategory.Name = "mnuAddCategory"
        resources.ApplyResources(Me.mnuAddCategory, "mnuAddCategory")
        '
        'mnuDeleteCategory
        '
        Me.mnuDeleteCategory.Name = "mnuDeleteCategory"
        resources.ApplyResources(Me.mnuDeleteCategory, "mnuDeleteCategory")
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        resources.ApplyResources(Me.ToolStripSeparator3, "ToolStripSeparator3")
        '
        'mnuFoldCategory
        '
        Me.mnuFoldCategory.Name = "mnuFoldCategory"
        resources.ApplyResources(Me.mnuFoldCategory, "mnuFoldCategory")
        '
        'mnuExpandCategory
        '
        Me.mnuExpandCategory.Name = "mnuExpandCategory"
        resources.ApplyResources(Me.mnuExpandCategory, "mnuExpandCategory")
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'mnuExportImport
        '
        Me.mnuExportImport.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExportPage, Me.mnuImportPage})
        Me.mnuExportImport.Name = "mnuExportImport"
        resources.ApplyResources(Me.mnuExportImport, "mnuExportImport")
        '
        'mnuExportPage
        '
        Me.mnuExportPage.Name = "mnuExportPage"
        resources.ApplyResources(Me.mnuExportPage, "mnuExportPage")
        '
        'mnuImportPage
        '
        Me.mnuImportPage.Name = "mnuImportPage"
        resources.ApplyResources(Me.mnuImportPage, "mnuImportPage")
        '
        'mnuSaveAll
        '
        Me.mnuSaveAll.Name = "mnuSaveAll"
        resources.ApplyResources(Me.mnuSaveAll, "mnuSaveAll")
        '
        'txtPageName
        '
        resources.ApplyResources(Me.txtPageName, "txtPageName")
        Me.txtPageName.Name = "txtPageName"
        Me.txtPageName.TabStop = False
        '
        'lblPageName
        '
        resources.ApplyResources(Me.lblPageName, "lblPageName")
        Me.lblPageName.Name = "lblPageName"
        '
        'ToolStripLabel1
        '
        Me.ToolStripLabel1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripLabel1.Name = "ToolStripLabel1"
        resources.ApplyResources(Me.ToolStripLabel1, "ToolStripLabel1")
        '
        'tabFieldTool
        '
        Me.tabFieldTool.AcceptsCtrlTab = False
        Me.tabFieldTool.Animate = False
        Me.tabFieldTool.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tabFieldTool.Controls.Add(Me.tabPageFieldTool0)
        resources.ApplyResources(Me.tabFieldTool, "tabFieldTool")
        Me.tabFieldTool.Name = "tabFieldTool"
        Me.tabFieldTool.ShowTabList = True
        Me.tabFieldTool.TabAreaSpacing = 5
        Me.tabFieldTool.TabLook = C1.Win.C1Command.ButtonLookFlags.Text
        Me.tabFieldTool.TabsCanFocus = False
        Me.tabFieldTool.TabsSpacing = 5
        Me.tabFieldTool.TabStyle = CType(6, C1.Win.C1Command.TabStyleEnum)
        Me.tabFieldTool.UIStrings.Content = CType(resources.GetObject("tabFieldTool.UIStrings.Content"), String())
        Me.tabFieldTool.VisualStyle = C1.Win.C1Command.VisualStyle.Custom
        Me.tabFieldTool.VisualStyleBase = CType(7, C1.Win.C1Command.VisualStyle)
        '
        'tabPageFieldTool0
        '
        Me.tabPageFieldTool0.CaptionVisible = True
        resources.ApplyResources(Me.tabPageFieldTool0, "tabPageFieldTool0")
        Me.tabPageFieldTool0.Name = "tabPageFieldTool0"
        '
        'ctlFieldToolBox
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.pnTitleBar)
        Me.Controls.Add(Me.tabFieldTool)
        Me.Name = "ctlFieldToolBox"
        resources.ApplyResources(Me, "$this")
        Me.pnTitleBar.ResumeLayout(False)
        Me.pnTitleBar.PerformLayout()
        Me.tsCommand.ResumeLayout(False)
        Me.tsCommand.PerformLayout()
        CType(Me.tabFieldTool, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabFieldTool.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnTitleBar As System.Windows.Forms.Panel
    Friend WithEvents tabFieldTool As C1.Win.C1Command.C1DockingTab
    Friend WithEvents tabPageFieldTool0 As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents tsCommand As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripLabel1 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents txtPageName As System.Windows.Forms.TextBox
    Friend WithEvents lblPageName As System.Windows.Forms.Label
    Friend WithEvents tsBtnMenu As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents mnuAddPage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeletePage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAddCategory As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteCategory As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuExportImport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExportPage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportPage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents threadFileLoad As System.ComponentModel.BackgroundWorker
    Friend WithEvents threadFileSave As System.ComponentModel.BackgroundWorker
    Friend WithEvents mnuRenameCatrgory As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExpandCategory As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFoldCategory As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator

End Class
End Namespace
