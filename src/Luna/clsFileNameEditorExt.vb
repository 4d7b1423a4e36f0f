Imports System.ComponentModel
Imports System.Drawing.Design

Namespace Luna
''' <summary>
''' ファイル名プロパティをファイルダイアログで選ぶ。フィルタはプロパティの PropertyFileExtention。
''' </summary>
Public Class clsFileNameEditorExt
    Inherits UITypeEditor
    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        ' Modal makes the grid show a "..." button that calls EditValue.
        Return UITypeEditorEditStyle.Modal
    End Function
    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        ' Stays Undef when there is no context or the property has no
        ' PropertyFileExtentionAttribute.
        Dim file_type As clsFileName.enFileType = clsFileName.enFileType.Undef
        If context IsNot Nothing AndAlso context.PropertyDescriptor IsNot Nothing Then
            Dim att As PropertyFileExtentionAttribute = TryCast(context.PropertyDescriptor.Attributes(GetType(PropertyFileExtentionAttribute)), PropertyFileExtentionAttribute)
            If att IsNot Nothing Then file_type = att.PropertyFileExtention
        End If
        ' CStr of Nothing gives Nothing, so the If turns it into "".
        Dim fn As String = If(CStr(value), "")
        Dim dialoginfo As New clsFileName.clsFileDialogInfo(file_type)
        Using ofd As New OpenFileDialog
            With ofd
                .DefaultExt = dialoginfo.DefaultExt
                .Filter = dialoginfo.Filter
                .FilterIndex = dialoginfo.FilterIndex
                ' 種別のない出力ファイル名 (.PRN など) は新しい名前も選べる
                .CheckFileExists = file_type <> clsFileName.enFileType.Undef
                .InitialDirectory = clsFileName.GetDirectoryName(fn)
                .FileName = clsFileName.GetFileName(fn)
                ' On Cancel, value is returned unchanged, so the grid sees no edit. On OK, the
                ' full path from the dialog replaces it.
                If .ShowDialog() = DialogResult.OK Then
                    value = .FileName
                End If
            End With
        End Using
        Return value
    End Function
End Class
End Namespace
