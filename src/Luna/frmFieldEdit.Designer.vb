Namespace Luna
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFieldEdit
    Inherits System.Windows.Forms.Form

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFieldEdit))
        Me.txtSingleLine = New System.Windows.Forms.TextBox()
        Me.pnEditText = New System.Windows.Forms.Panel()
        Me.txtMultiLine = New System.Windows.Forms.TextBox()
        Me.grdEdit = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me.timerOpacity = New System.Windows.Forms.Timer(Me.components)
        Me.timerOpacity2 = New System.Windows.Forms.Timer(Me.components)
        Me.lblTemp = New System.Windows.Forms.Label()
        Me.tsProperty = New System.Windows.Forms.ToolStrip()
        Me.tsExpand = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsCancelButton = New System.Windows.Forms.ToolStripButton()
        Me.tsOkButton = New System.Windows.Forms.ToolStripButton()
        Me.tabProperty = New C1.Win.C1Command.C1DockingTab()
        Me.tabPageFieldText = New C1.Win.C1Command.C1DockingTabPage()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cbxTextFontSize = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cbxTextFont = New Luna.ctlFontCombo()
        Me.tabPageFieldGridText = New C1.Win.C1Command.C1DockingTabPage()
        Me.tabPageFieldBarcode = New C1.Win.C1Command.C1DockingTabPage()
        Me.cbxBarcode = New System.Windows.Forms.ComboBox()
        Me.tabPageFieldGridImage = New C1.Win.C1Command.C1DockingTabPage()
        Me.tabPageFieldRfid = New C1.Win.C1Command.C1DockingTabPage()
        Me.cbxRfidTagSelect = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtRfidRetry = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.grdRfid = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me.grdImageListEdit = New Luna.ctlImageListEdit()
        CType(Me.grdEdit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tsProperty.SuspendLayout()
        CType(Me.tabProperty, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabProperty.SuspendLayout()
        Me.tabPageFieldText.SuspendLayout()
        Me.tabPageFieldBarcode.SuspendLayout()
        Me.tabPageFieldRfid.SuspendLayout()
        CType(Me.grdRfid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtSingleLine
        '
        Me.txtSingleLine.BorderStyle = System.Windows.Forms.BorderStyle.None
        resources.ApplyResources(Me.txtSingleLine, "txtSingleLine")
        Me.txtSingleLine.Name = "txtSingleLine"
        '
        'pnEditText
        '
        resources.ApplyResources(Me.pnEditText, "pnEditText")
        Me.pnEditText.Name = "pnEditText"
        '
        'txtMultiLine
        '
        Me.txtMultiLine.AcceptsReturn = True
        Me.txtMultiLine.AcceptsTab = True
        Me.txtMultiLine.BorderStyle = System.Windows.Forms.BorderStyle.None
        resources.ApplyResources(Me.txtMultiLine, "txtMultiLine")
        Me.txtMultiLine.Name = "txtMultiLine"
        '
        'grdEdit
        '
        Me.grdEdit.AllowAddNew = True
        Me.grdEdit.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.grdEdit.BackColor = System.Drawing.Color.White
        Me.grdEdit.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None
        resources.ApplyResources(Me.grdEdit, "grdEdit")
        Me.grdEdit.Cursor = System.Windows.Forms.Cursors.Default
        Me.grdEdit.ForeColor = System.Drawing.Color.Black
        Me.grdEdit.KeyActionEnter = C1.Win.C1FlexGrid.KeyActionEnum.MoveAcross
        Me.grdEdit.Name = "grdEdit"
        Me.grdEdit.Rows.Count = 3
        Me.grdEdit.Rows.DefaultSize = 17
        Me.grdEdit.Rows.Fixed = 0
        Me.grdEdit.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.grdEdit.StyleInfo = resources.GetString("grdEdit.StyleInfo")
        '
        'timerOpacity
        '
        '
        'timerOpacity2
        '
        '
        'lblTemp
        '
        resources.ApplyResources(Me.lblTemp, "lblTemp")
        Me.lblTemp.Name = "lblTemp"
        Me.lblTemp.UseMnemonic = False
        '
        'tsProperty
        '
        Me.tsProperty.CanOverflow = False
        resources.ApplyResources(Me.tsProperty, "tsProperty")
        Me.tsProperty.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsProperty.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsProperty.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsExpand, Me.ToolStripSeparator1, Me.tsCancelButton, Me.tsOkButton})
        Me.tsProperty.Name = "tsProperty"
        '
        'tsExpand
        '
        Me.tsExpand.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.tsExpand, "tsExpand")
        Me.tsExpand.Name = "tsExpand"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'tsCancelButton
        '
        Me.tsCancelButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tsCancelButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.tsCancelButton, "tsCancelButton")
        Me.tsCancelButton.Name = "tsCancelButton"
        '
        'tsOkButton
        '
        Me.tsOkButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tsOkButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.tsOkButton, "tsOkButton")
        Me.tsOkButton.Name = "tsOkButton"
        '
        'tabProperty
        '
        Me.tabProperty.AcceptsCtrlTab = False
        Me.tabProperty.Animate = False
        Me.tabProperty.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tabProperty.Controls.Add(Me.tabPageFieldText)
        Me.tabProperty.Controls.Add(Me.tabPageFieldGridText)
        Me.tabProperty.Controls.Add(Me.tabPageFieldBarcode)
        Me.tabProperty.Controls.Add(Me.tabPageFieldGridImage)
        Me.tabProperty.Controls.Add(Me.tabPageFieldRfid)
        resources.ApplyResources(Me.tabProperty, "tabProperty")
        Me.tabProperty.Indent = 0
        Me.tabProperty.Name = "tabProperty"
        Me.tabProperty.Padding = New System.Drawing.Point(0, 0)
        Me.tabProperty.ShowSingleTab = False
        Me.tabProperty.TabAreaSpacing = 0
        Me.tabProperty.TabLook = CType(1, C1.Win.C1Command.ButtonLookFlags)
        Me.tabProperty.TabsCanFocus = False
        Me.tabProperty.TabsSpacing = 0
        Me.tabProperty.TabStyle = CType(1, C1.Win.C1Command.TabStyleEnum)
        Me.tabProperty.VisualStyle = C1.Win.C1Command.VisualStyle.Custom
        Me.tabProperty.VisualStyleBase = CType(13, C1.Win.C1Command.VisualStyle)
        '
        'tabPageFieldText
        '
        Me.tabPageFieldText.Controls.Add(Me.Label3)
        Me.tabPageFieldText.Controls.Add(Me.cbxTextFontSize)
        Me.tabPageFieldText.Controls.Add(Me.Label1)
        Me.tabPageFieldText.Controls.Add(Me.cbxTextFont)
        resources.ApplyResources(Me.tabPageFieldText, "tabPageFieldText")
        Me.tabPageFieldText.Name = "tabPageFieldText"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'cbxTextFontSize
        '
        Me.cbxTextFontSize.FormattingEnabled = True
        resources.ApplyResources(Me.cbxTextFontSize, "cbxTextFontSize")
        Me.cbxTextFontSize.Name = "cbxTextFontSize"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'cbxTextFont
        '
        resources.ApplyResources(Me.cbxTextFont, "cbxTextFont")
        Me.cbxTextFont.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cbxTextFont.FormattingEnabled = True
        Me.cbxTextFont.Name = "cbxTextFont"
        Me.cbxTextFont.SelectFont = "MS UI Gothic"
        '
        'tabPageFieldGridText
        '
        resources.ApplyResources(Me.tabPageFieldGridText, "tabPageFieldGridText")
        Me.tabPageFieldGridText.Name = "tabPageFieldGridText"
        '
        'tabPageFieldBarcode
        '
        Me.tabPageFieldBarcode.Controls.Add(Me.cbxBarcode)
        resources.ApplyResources(Me.tabPageFieldBarcode, "tabPageFieldBarcode")
        Me.tabPageFieldBarcode.Name = "tabPageFieldBarcode"
        '
        'cbxBarcode
        '
        resources.ApplyResources(Me.cbxBarcode, "cbxBarcode")
        Me.cbxBarcode.FormattingEnabled = True
        Me.cbxBarcode.Name = "cbxBarcode"
        '
        'tabPageFieldGridImage
        '
        resources.ApplyResources(Me.tabPageFieldGridImage, "tabPageFieldGridImage")
        Me.tabPageFieldGridImage.Name = "tabPageFieldGridImage"
        '
        'tabPageFieldRfid
        '
        resources.ApplyResources(Me.tabPageFieldRfid, "tabPageFieldRfid")
        Me.tabPageFieldRfid.Controls.Add(Me.cbxRfidTagSelect)
        Me.tabPageFieldRfid.Controls.Add(Me.Label4)
        Me.tabPageFieldRfid.Controls.Add(Me.txtRfidRetry)
        Me.tabPageFieldRfid.Controls.Add(Me.Label2)
        Me.tabPageFieldRfid.Name = "tabPageFieldRfid"
        '
        'cbxRfidTagSelect
        '
        Me.cbxRfidTagSelect.FormattingEnabled = True
        resources.ApplyResources(Me.cbxRfidTagSelect, "cbxRfidTagSelect")
        Me.cbxRfidTagSelect.Name = "cbxRfidTagSelect"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'txtRfidRetry
        '
        resources.ApplyResources(Me.txtRfidRetry, "txtRfidRetry")
        Me.txtRfidRetry.Name = "txtRfidRetry"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'grdRfid
        '
        Me.grdRfid.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.grdRfid.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        resources.ApplyResources(Me.grdRfid, "grdRfid")
        Me.grdRfid.EditOptions = CType(112, C1.Win.C1FlexGrid.EditFlags)
        Me.grdRfid.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Never
        Me.grdRfid.Name = "grdRfid"
        Me.grdRfid.Rows.Count = 7
        Me.grdRfid.Rows.DefaultSize = 18
        Me.grdRfid.ScrollBars = System.Windows.Forms.ScrollBars.Horizontal
        Me.grdRfid.ScrollOptions = CType(1, C1.Win.C1FlexGrid.ScrollFlags)
        Me.grdRfid.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        '
        'grdImageListEdit
        '
        resources.ApplyResources(Me.grdImageListEdit, "grdImageListEdit")
        Me.grdImageListEdit.Name = "grdImageListEdit"
        '
        'frmFieldEdit
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ControlBox = False
        Me.Controls.Add(Me.tabProperty)
        Me.Controls.Add(Me.txtSingleLine)
        Me.Controls.Add(Me.grdEdit)
        Me.Controls.Add(Me.grdImageListEdit)
        Me.Controls.Add(Me.grdRfid)
        Me.Controls.Add(Me.txtMultiLine)
        Me.Controls.Add(Me.tsProperty)
        Me.Controls.Add(Me.lblTemp)
        Me.Controls.Add(Me.pnEditText)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFieldEdit"
        Me.Opacity = 0.9R
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        CType(Me.grdEdit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tsProperty.ResumeLayout(False)
        Me.tsProperty.PerformLayout()
        CType(Me.tabProperty, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabProperty.ResumeLayout(False)
        Me.tabPageFieldText.ResumeLayout(False)
        Me.tabPageFieldText.PerformLayout()
        Me.tabPageFieldBarcode.ResumeLayout(False)
        Me.tabPageFieldRfid.ResumeLayout(False)
        Me.tabPageFieldRfid.PerformLayout()
        CType(Me.grdRfid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtSingleLine As System.Windows.Forms.TextBox
    Friend WithEvents pnEditText As System.Windows.Forms.Panel
    Friend WithEvents txtMultiLine As System.Windows.Forms.TextBox
    Friend WithEvents grdEdit As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents timerOpacity As System.Windows.Forms.Timer
    Friend WithEvents timerOpacity2 As System.Windows.Forms.Timer
    Friend WithEvents lblTemp As System.Windows.Forms.Label
    Friend WithEvents tsProperty As System.Windows.Forms.ToolStrip
    Friend WithEvents tsExpand As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsCancelButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsOkButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents tabProperty As C1.Win.C1Command.C1DockingTab
    Friend WithEvents tabPageFieldText As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents tabPageFieldGridText As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents cbxTextFont As ctlFontCombo
    Friend WithEvents cbxTextFontSize As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tabPageFieldBarcode As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents grdImageListEdit As Luna.ctlImageListEdit
    Friend WithEvents tabPageFieldGridImage As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents cbxBarcode As System.Windows.Forms.ComboBox
    Friend WithEvents tabPageFieldRfid As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents grdRfid As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents cbxRfidTagSelect As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtRfidRetry As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
End Class
End Namespace
