Namespace Luna
''' <summary>
''' フォームの基本クラス。acEscapeClose が True のとき Esc キーでキャンセルとして閉じる
''' </summary>
Public Class clsBaseForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' With DefaultValue False, the designer writes the property only when it is set to True.
    ''' </summary>
    <System.ComponentModel.Category("acs拡張"), System.ComponentModel.Description("Esc キーでフォームを閉じる"), System.ComponentModel.DefaultValue(False)>
    Public Property acEscapeClose As Boolean = False

    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        ' keyData includes modifier keys, so Shift+Esc does not match Keys.Escape and goes on to
        ' the base handling.
        If acEscapeClose AndAlso keyData = Keys.Escape Then
            ' DialogResult is set first so that ShowDialog returns Cancel. Returning True consumes
            ' the key.
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
            Return True
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function

End Class
End Namespace
