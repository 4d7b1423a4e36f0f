' Dialog that holds a script language choice for its caller and closes with OK or Cancel as its
' dialog result.
Namespace Luna
Public Class frmScriptEdit
    Inherits clsBaseForm

    Public Property ScriptLanguage As clsLabel.enScriptLanguage
        Get
            Return mscript_language
        End Get
        Set(ByVal value As clsLabel.enScriptLanguage)
            mscript_language = value
        End Set
    End Property
    ''' <summary>
    ''' VBScript unless the caller sets ScriptLanguage before showing the form.
    ''' </summary>
    Private mscript_language As clsLabel.enScriptLanguage = clsLabel.enScriptLanguage.VBScript

    ''' <summary>
    ''' Setting DialogResult makes ShowDialog return OK to the caller.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
End Namespace
