Namespace Luna

  <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
  Partial Class ctlPanel
    Inherits ContainerControl

#Region " Windows フォーム デザイナで生成されたコード "

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
      Try
        If disposing Then
          If Not (components Is Nothing) Then
            components.Dispose()
          End If
        End If
      Finally
        MyBase.Dispose(disposing)
      End Try
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

      components = New System.ComponentModel.Container
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlPanel))
      Me.pnCustom = New System.Windows.Forms.Panel
      Me.tsCustomPanel = New System.Windows.Forms.ToolStrip
      Me.btnCustomPanelLeft = New System.Windows.Forms.ToolStripButton
      Me.btnCustomPanelRight = New System.Windows.Forms.ToolStripButton
      Me.lblCustomPanel = New System.Windows.Forms.ToolStripLabel
      Me.btnCustomPanelHide = New System.Windows.Forms.ToolStripButton
      Me.timerSlide = New System.Windows.Forms.Timer(Me.components)
      Me.pnCustom.SuspendLayout()
      Me.tsCustomPanel.SuspendLayout()
      Me.SuspendLayout()
      '
      'pnCustom
      '
      Me.pnCustom.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
      Me.pnCustom.Controls.Add(Me.tsCustomPanel)
      resources.ApplyResources(Me.pnCustom, "pnCustom")
      Me.pnCustom.Name = "pnCustom"
      '
      'tsCustomPanel
      '
      Me.tsCustomPanel.AllowMerge = False
      Me.tsCustomPanel.BackColor = System.Drawing.Color.PaleTurquoise
      Me.tsCustomPanel.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
      Me.tsCustomPanel.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnCustomPanelLeft, Me.btnCustomPanelRight, Me.lblCustomPanel, Me.btnCustomPanelHide})
      resources.ApplyResources(Me.tsCustomPanel, "tsCustomPanel")
      Me.tsCustomPanel.Name = "tsCustomPanel"
      '
      'btnCustomPanelLeft
      '
      Me.btnCustomPanelLeft.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      resources.ApplyResources(Me.btnCustomPanelLeft, "btnCustomPanelLeft")
      Me.btnCustomPanelLeft.Name = "btnCustomPanelLeft"
      '
      'btnCustomPanelRight
      '
      Me.btnCustomPanelRight.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      resources.ApplyResources(Me.btnCustomPanelRight, "btnCustomPanelRight")
      Me.btnCustomPanelRight.Name = "btnCustomPanelRight"
      '
      'lblCustomPanel
      '
      Me.lblCustomPanel.Name = "lblCustomPanel"
      resources.ApplyResources(Me.lblCustomPanel, "lblCustomPanel")
      '
      'btnCustomPanelHide
      '
      Me.btnCustomPanelHide.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
      Me.btnCustomPanelHide.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      resources.ApplyResources(Me.btnCustomPanelHide, "btnCustomPanelHide")
      Me.btnCustomPanelHide.Name = "btnCustomPanelHide"
      '
      'timerSlide
      '
      Me.timerSlide.Interval = 10
      '
      'ctlPanel
      '
      Me.Controls.Add(Me.pnCustom)
      resources.ApplyResources(Me, "$this")
      Me.pnCustom.ResumeLayout(False)
      Me.pnCustom.PerformLayout()
      Me.tsCustomPanel.ResumeLayout(False)
      Me.tsCustomPanel.PerformLayout()
      Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnCustom As System.Windows.Forms.Panel
    Friend WithEvents tsCustomPanel As System.Windows.Forms.ToolStrip
    Friend WithEvents btnCustomPanelLeft As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnCustomPanelHide As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnCustomPanelRight As System.Windows.Forms.ToolStripButton
    Friend WithEvents lblCustomPanel As System.Windows.Forms.ToolStripLabel
    Friend WithEvents timerSlide As System.Windows.Forms.Timer
#End Region

  End Class

End Namespace
