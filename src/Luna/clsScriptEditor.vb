Imports System.ComponentModel
Imports System.Drawing.Design

Namespace Luna
''' <summary>
''' clsLabelInfo.ScriptCode を frmScriptEdit で編集する。
''' </summary>
Public Class clsScriptEditor
    Inherits UITypeEditor
    ''' <summary>
    ''' Modal gives the property a button that opens frmScriptEdit.
    ''' </summary>
    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.Modal
    End Function
    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Using frm As New frmScriptEdit
            ' When the grid is editing a clsLabelInfo, its ScriptLanguage is passed to the form;
            ' otherwise the form keeps its own language setting.
            Dim inf As clsLabel.clsLabelInfo = If(context Is Nothing, Nothing, TryCast(context.Instance, clsLabel.clsLabelInfo))
            If inf IsNot Nothing Then frm.ScriptLanguage = inf.ScriptLanguage
            frm.txtScript.Text = CStr(value)
            ' The value is replaced only on OK; Cancel returns the original object unchanged.
            If frm.ShowDialog() = DialogResult.OK Then
                value = frm.txtScript.Text
            End If
        End Using
        Return value
    End Function
End Class
End Namespace
