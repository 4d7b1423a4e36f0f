Namespace Luna
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlImageListEdit
    Inherits System.Windows.Forms.UserControl

    'UserControl はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlImageListEdit))
        Me.spPanel = New System.Windows.Forms.SplitContainer
        Me.grdImageList = New C1.Win.C1FlexGrid.C1FlexGrid
        Me.grdImageStock = New C1.Win.C1FlexGrid.C1FlexGrid
        Me.ctxMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ctxMenuAkaX = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.ctxMenuClearAll = New System.Windows.Forms.ToolStripMenuItem
        Me.tooltipGrid = New System.Windows.Forms.ToolTip(Me.components)
        Me.spPanel.Panel1.SuspendLayout()
        Me.spPanel.Panel2.SuspendLayout()
        Me.spPanel.SuspendLayout()
        CType(Me.grdImageList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdImageStock, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ctxMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'spPanel
        '
        Me.spPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.spPanel.Location = New System.Drawing.Point(0, 0)
        Me.spPanel.Name = "spPanel"
        Me.spPanel.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'spPanel.Panel1
        '
        Me.spPanel.Panel1.Controls.Add(Me.grdImageList)
        Me.spPanel.Panel1.Padding = New System.Windows.Forms.Padding(4, 4, 4, 0)
        Me.spPanel.Panel1MinSize = 60
        '
        'spPanel.Panel2
        '
        Me.spPanel.Panel2.Controls.Add(Me.grdImageStock)
        Me.spPanel.Panel2.Padding = New System.Windows.Forms.Padding(4, 0, 4, 4)
        Me.spPanel.Panel2MinSize = 0
        Me.spPanel.Size = New System.Drawing.Size(321, 354)
        Me.spPanel.SplitterDistance = 148
        Me.spPanel.SplitterIncrement = 2
        Me.spPanel.TabIndex = 1
        '
        'grdImageList
        '
        Me.grdImageList.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.grdImageList.AllowEditing = False
        Me.grdImageList.AllowResizing = C1.Win.C1FlexGrid.AllowResizingEnum.None
        Me.grdImageList.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.grdImageList.ColumnInfo = "8,0,0,0,0,80,Columns:"
        Me.grdImageList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdImageList.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw
        Me.grdImageList.DropMode = C1.Win.C1FlexGrid.DropModeEnum.Manual
        Me.grdImageList.EditOptions = C1.Win.C1FlexGrid.EditFlags.UseMnemonic
        Me.grdImageList.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.Heavy
        Me.grdImageList.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Never
        Me.grdImageList.Location = New System.Drawing.Point(4, 4)
        Me.grdImageList.Name = "grdImageList"
        Me.grdImageList.Rows.Count = 6
        Me.grdImageList.Rows.DefaultSize = 16
        Me.grdImageList.Rows.Fixed = 0
        Me.grdImageList.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.grdImageList.ShowSortPosition = C1.Win.C1FlexGrid.ShowSortPositionEnum.None
        Me.grdImageList.ShowThemedHeaders = C1.Win.C1FlexGrid.ShowThemedHeadersEnum.Rows
        Me.grdImageList.Size = New System.Drawing.Size(313, 144)
        Me.grdImageList.StyleInfo = resources.GetString("grdImageList.StyleInfo")
        Me.grdImageList.TabIndex = 1
        '
        'grdImageStock
        '
        Me.grdImageStock.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.grdImageStock.AllowEditing = False
        Me.grdImageStock.AllowResizing = C1.Win.C1FlexGrid.AllowResizingEnum.None
        Me.grdImageStock.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.grdImageStock.ColumnInfo = "7,0,0,0,0,80,Columns:"
        Me.grdImageStock.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdImageStock.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw
        Me.grdImageStock.EditOptions = C1.Win.C1FlexGrid.EditFlags.UseMnemonic
        Me.grdImageStock.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.Heavy
        Me.grdImageStock.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Never
        Me.grdImageStock.Location = New System.Drawing.Point(4, 0)
        Me.grdImageStock.Name = "grdImageStock"
        Me.grdImageStock.Rows.Count = 3
        Me.grdImageStock.Rows.DefaultSize = 16
        Me.grdImageStock.Rows.Fixed = 0
        Me.grdImageStock.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.grdImageStock.ShowSortPosition = C1.Win.C1FlexGrid.ShowSortPositionEnum.None
        Me.grdImageStock.ShowThemedHeaders = C1.Win.C1FlexGrid.ShowThemedHeadersEnum.Rows
        Me.grdImageStock.Size = New System.Drawing.Size(313, 198)
        Me.grdImageStock.StyleInfo = resources.GetString("grdImageStock.StyleInfo")
        Me.grdImageStock.TabIndex = 2
        '
        'ctxMenu
        '
        Me.ctxMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ctxMenuAkaX, Me.ToolStripSeparator1, Me.ctxMenuClearAll})
        Me.ctxMenu.Name = "ctxMenu"
        Me.ctxMenu.Size = New System.Drawing.Size(153, 54)
        '
        'ctxMenuAkaX
        '
        Me.ctxMenuAkaX.Name = "ctxMenuAkaX"
        Me.ctxMenuAkaX.Size = New System.Drawing.Size(152, 22)
        Me.ctxMenuAkaX.Text = "赤 × ON/OFF"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(149, 6)
        '
        'ctxMenuClearAll
        '
        Me.ctxMenuClearAll.Name = "ctxMenuClearAll"
        Me.ctxMenuClearAll.Size = New System.Drawing.Size(152, 22)
        Me.ctxMenuClearAll.Text = "全て消去 ..."
        '
        'tooltipGrid
        '
        Me.tooltipGrid.AutoPopDelay = 3000
        Me.tooltipGrid.InitialDelay = 500
        Me.tooltipGrid.ReshowDelay = 100
        '
        'ctlImageListEdit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.spPanel)
        Me.Name = "ctlImageListEdit"
        Me.Size = New System.Drawing.Size(321, 354)
        Me.spPanel.Panel1.ResumeLayout(False)
        Me.spPanel.Panel2.ResumeLayout(False)
        Me.spPanel.ResumeLayout(False)
        CType(Me.grdImageList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdImageStock, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ctxMenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents spPanel As System.Windows.Forms.SplitContainer
    Friend WithEvents grdImageList As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents grdImageStock As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents ctxMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ctxMenuAkaX As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tooltipGrid As System.Windows.Forms.ToolTip
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ctxMenuClearAll As System.Windows.Forms.ToolStripMenuItem


End Class
End Namespace
