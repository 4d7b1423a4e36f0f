Namespace Luna
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPrintDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPrintDialog))
        Me.cmdSave = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cbFile = New System.Windows.Forms.CheckBox
        Me.cbBackGround = New System.Windows.Forms.CheckBox
        Me.cbColor = New System.Windows.Forms.CheckBox
        Me.cbDuplex = New System.Windows.Forms.CheckBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOk = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.numUDTo = New System.Windows.Forms.NumericUpDown
        Me.numUDFrom = New System.Windows.Forms.NumericUpDown
        Me.rbPage = New System.Windows.Forms.RadioButton
        Me.rbCurrent = New System.Windows.Forms.RadioButton
        Me.rbAll = New System.Windows.Forms.RadioButton
        Me.cmdProperty = New System.Windows.Forms.Button
        Me.cbxPrinter = New System.Windows.Forms.ComboBox
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.numUDTo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numUDFrom, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdSave
        '
        resources.ApplyResources(Me.cmdSave, "cmdSave")
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cbFile)
        Me.GroupBox2.Controls.Add(Me.cbBackGround)
        Me.GroupBox2.Controls.Add(Me.cbColor)
        Me.GroupBox2.Controls.Add(Me.cbDuplex)
        resources.ApplyResources(Me.GroupBox2, "GroupBox2")
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.TabStop = False
        '
        'cbFile
        '
        resources.ApplyResources(Me.cbFile, "cbFile")
        Me.cbFile.Name = "cbFile"
        Me.cbFile.UseVisualStyleBackColor = True
        '
        'cbBackGround
        '
        resources.ApplyResources(Me.cbBackGround, "cbBackGround")
        Me.cbBackGround.Name = "cbBackGround"
        Me.cbBackGround.UseVisualStyleBackColor = True
        '
        'cbColor
        '
        resources.ApplyResources(Me.cbColor, "cbColor")
        Me.cbColor.Name = "cbColor"
        Me.cbColor.UseVisualStyleBackColor = True
        '
        'cbDuplex
        '
        resources.ApplyResources(Me.cbDuplex, "cbDuplex")
        Me.cbDuplex.Name = "cbDuplex"
        Me.cbDuplex.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        resources.ApplyResources(Me.cmdCancel, "cmdCancel")
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        resources.ApplyResources(Me.cmdOk, "cmdOk")
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.numUDTo)
        Me.GroupBox1.Controls.Add(Me.numUDFrom)
        Me.GroupBox1.Controls.Add(Me.rbPage)
        Me.GroupBox1.Controls.Add(Me.rbCurrent)
        Me.GroupBox1.Controls.Add(Me.rbAll)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'numUDTo
        '
        resources.ApplyResources(Me.numUDTo, "numUDTo")
        Me.numUDTo.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.numUDTo.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numUDTo.Name = "numUDTo"
        Me.numUDTo.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'numUDFrom
        '
        resources.ApplyResources(Me.numUDFrom, "numUDFrom")
        Me.numUDFrom.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.numUDFrom.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numUDFrom.Name = "numUDFrom"
        Me.numUDFrom.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'rbPage
        '
        resources.ApplyResources(Me.rbPage, "rbPage")
        Me.rbPage.Name = "rbPage"
        Me.rbPage.TabStop = True
        Me.rbPage.UseVisualStyleBackColor = True
        '
        'rbCurrent
        '
        resources.ApplyResources(Me.rbCurrent, "rbCurrent")
        Me.rbCurrent.Name = "rbCurrent"
        Me.rbCurrent.TabStop = True
        Me.rbCurrent.UseVisualStyleBackColor = True
        '
        'rbAll
        '
        resources.ApplyResources(Me.rbAll, "rbAll")
        Me.rbAll.Name = "rbAll"
        Me.rbAll.TabStop = True
        Me.rbAll.UseVisualStyleBackColor = True
        '
        'cmdProperty
        '
        resources.ApplyResources(Me.cmdProperty, "cmdProperty")
        Me.cmdProperty.Name = "cmdProperty"
        Me.cmdProperty.UseVisualStyleBackColor = True
        '
        'cbxPrinter
        '
        Me.cbxPrinter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxPrinter.FormattingEnabled = True
        resources.ApplyResources(Me.cbxPrinter, "cbxPrinter")
        Me.cbxPrinter.Name = "cbxPrinter"
        '
        'frmPrintDialog
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdProperty)
        Me.Controls.Add(Me.cbxPrinter)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmPrintDialog"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.numUDTo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numUDFrom, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdSave As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cbColor As System.Windows.Forms.CheckBox
    Friend WithEvents cbDuplex As System.Windows.Forms.CheckBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents numUDTo As System.Windows.Forms.NumericUpDown
    Friend WithEvents numUDFrom As System.Windows.Forms.NumericUpDown
    Friend WithEvents rbPage As System.Windows.Forms.RadioButton
    Friend WithEvents rbCurrent As System.Windows.Forms.RadioButton
    Friend WithEvents rbAll As System.Windows.Forms.RadioButton
    Friend WithEvents cmdProperty As System.Windows.Forms.Button
    Friend WithEvents cbxPrinter As System.Windows.Forms.ComboBox
    Friend WithEvents cbBackGround As System.Windows.Forms.CheckBox
    Friend WithEvents cbFile As System.Windows.Forms.CheckBox
End Class
End Namespace
