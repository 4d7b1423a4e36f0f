Namespace Luna
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlColorDropDown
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlColorDropDown))
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.picImage = New System.Windows.Forms.PictureBox()
        Me.cbxColor = New Luna.ctlColorComboBox()
        CType(Me.picImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        resources.ApplyResources(Me.lblTitle, "lblTitle")
        Me.lblTitle.Name = "lblTitle"
        '
        'picImage
        '
        resources.ApplyResources(Me.picImage, "picImage")
        Me.picImage.InitialImage = Nothing
        Me.picImage.Name = "picImage"
        Me.picImage.TabStop = False
        '
        'cbxColor
        '
        resources.ApplyResources(Me.cbxColor, "cbxColor")
        Me.cbxColor.BackColor = System.Drawing.Color.White
        Me.cbxColor.ColorListType = Luna.ctlColorComboBox.enColorListType.Major
        Me.cbxColor.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cbxColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxColor.FormattingEnabled = True
        Me.cbxColor.Name = "cbxColor"
        Me.cbxColor.SelectColor = System.Drawing.Color.White
        '
        'ctlColorDropDown
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.picImage)
        Me.Controls.Add(Me.cbxColor)
        Me.DoubleBuffered = True
        Me.Name = "ctlColorDropDown"
        CType(Me.picImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cbxColor As Luna.ctlColorComboBox
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents picImage As System.Windows.Forms.PictureBox

End Class
End Namespace 'Lunaで分ける
