Imports System.Windows.Forms

Namespace Luna
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLabelError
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
    private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLabelError))
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.cmdClear = New System.Windows.Forms.Button()
        Me.lvError = New System.Windows.Forms.ListView()
        Me.cmdCopy = New System.Windows.Forms.Button()
        Me.cbErrorOff = New System.Windows.Forms.CheckBox()
        Me.cmdCancelPrint = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdOk
        '
        resources.ApplyResources(Me.cmdOk, "cmdOk")
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.UseVisualStyleBackColor = true
        '
        'cmdClear
        '
        resources.ApplyResources(Me.cmdClear, "cmdClear")
        Me.cmdClear.Name = "cmdClear"
        Me.cmdClear.UseVisualStyleBackColor = true
        '
        'lvError
        '
        resources.ApplyResources(Me.lvError, "lvError")
        Me.lvError.GridLines = true
        Me.lvError.MultiSelect = false
        Me.lvError.Name = "lvError"
        Me.lvError.ShowGroups = false
        Me.lvError.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lvError.UseCompatibleStateImageBehavior = false
        Me.lvError.View = System.Windows.Forms.View.Details
        '
        'cmdCopy
        '
        resources.ApplyResources(Me.cmdCopy, "cmdCopy")
        Me.cmdCopy.Name = "cmdCopy"
        Me.cmdCopy.UseVisualStyleBackColor = true
        '
        'cbErrorOff
        '
        resources.ApplyResources(Me.cbErrorOff, "cbErrorOff")
        Me.cbErrorOff.Name = "cbErrorOff"
        Me.cbErrorOff.UseVisualStyleBackColor = true
        '
        'cmdCancelPrint
        '
        resources.ApplyResources(Me.cmdCancelPrint, "cmdCancelPrint")
        Me.cmdCancelPrint.Name = "cmdCancelPrint"
        Me.cmdCancelPrint.UseVisualStyleBackColor = true
        '
        'frmLabelError
        '
        Me.acEscapeClose = true
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ControlBox = false
        Me.Controls.Add(Me.cmdCancelPrint)
        Me.Controls.Add(Me.cbErrorOff)
        Me.Controls.Add(Me.cmdCopy)
        Me.Controls.Add(Me.lvError)
        Me.Controls.Add(Me.cmdClear)
        Me.Controls.Add(Me.cmdOk)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.KeyPreview = true
        Me.Name = "frmLabelError"
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents cmdClear As System.Windows.Forms.Button
    Friend WithEvents lvError As System.Windows.Forms.ListView
    Friend WithEvents cmdCopy As System.Windows.Forms.Button
    Friend WithEvents cbErrorOff As System.Windows.Forms.CheckBox
    Friend WithEvents cmdCancelPrint As System.Windows.Forms.Button
End Class
End Namespace
