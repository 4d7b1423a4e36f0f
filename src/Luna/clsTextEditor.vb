Imports System.ComponentModel
Imports System.Drawing.Design

Namespace Luna
''' <summary>
''' 文字列プロパティを frmTextEdit で編集する。
''' </summary>
Public Class clsTextEditor
    Inherits UITypeEditor
    ''' <summary>
    ''' Modal gives the property a button that opens frmTextEdit.
    ''' </summary>
    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.Modal
    End Function
    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Using frm As New frmTextEdit
            ' A Nothing value is shown as an empty string, so the form always gets text.
            frm.EditText = If(CStr(value), "")
            ' Only OK replaces the value; Cancel returns the original, leaving the property as it
            ' was.
            If frm.ShowDialog() = DialogResult.OK Then
                value = frm.EditText
            End If
        End Using
        Return value
    End Function
End Class
End Namespace
