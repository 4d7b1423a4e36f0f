Namespace Luna
Public Class frmTextEdit
    Dim mtext As String = ""
    Dim mcrlf As Boolean = True
    Private Sub frmTextEdit_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        If mcrlf Then
            With mtext
                ' Line endings are converted only when the text has no CR LF pair; lone CR is
                ' checked before lone LF, so "a" LF "b" becomes "a" CR LF "b", and text mixing
                ' lone CR and LF gets only its CRs converted.
                If .IndexOf(Chr(13) & Chr(10)) < 0 Then
                    If .IndexOf(Chr(13)) >= 0 Then
                        mtext = .Replace(Chr(13), Chr(13) & Chr(10))
                    ElseIf .IndexOf(Chr(10)) >= 0 Then
                        mtext = .Replace(Chr(10), Chr(13) & Chr(10))
                    End If
                End If
            End With
        End If
        txtEdit.Text = mtext
    End Sub

    Private Sub frmTextEdit_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        ' EditText must be read before the form is disposed, since it is then reset to an empty
        ' string.
        mtext = ""
    End Sub
    Public Property EditText() As String
        Get
            Return mtext
        End Get
        Set(value As String)
            mtext = value
        End Set
    End Property

    Private Sub cmdOk_Click(sender As System.Object, e As System.EventArgs) Handles cmdOk.Click
        ' Only OK copies the edit back; Cancel leaves mtext as Shown left it, which may already be
        ' line-ending-converted.
        mtext = txtEdit.Text
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.EventArgs) Handles cmdCancel.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()
    End Sub
End Class
End Namespace
