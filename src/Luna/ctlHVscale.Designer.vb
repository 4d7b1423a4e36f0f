Namespace Luna
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlHVscale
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 次のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlHVscale))
        Me.picScale = New System.Windows.Forms.PictureBox
        Me.picRuler = New System.Windows.Forms.PictureBox
        CType(Me.picScale, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picRuler, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picScale
        '
        resources.ApplyResources(Me.picScale, "picScale")
        Me.picScale.Name = "picScale"
        Me.picScale.TabStop = False
        '
        'picRuler
        '
        resources.ApplyResources(Me.picRuler, "picRuler")
        Me.picRuler.Name = "picRuler"
        Me.picRuler.TabStop = False
        '
        'ctlHVscale
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.picRuler)
        Me.Controls.Add(Me.picScale)
        Me.DoubleBuffered = True
        Me.Name = "ctlHVscale"
        resources.ApplyResources(Me, "$this")
        CType(Me.picScale, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picRuler, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picScale As System.Windows.Forms.PictureBox
    Friend WithEvents picRuler As System.Windows.Forms.PictureBox

End Class
End Namespace
