Namespace Luna
''' <summary>
''' ファイル名プロパティのファイル種別 (clsFileNameEditorExt のフィルタ、ファイル名一覧)。
''' 引数なしのコンストラクタを持たないので、属性のないプロパティでは Attributes(...) が Nothing を返す。
''' </summary>
<AttributeUsage(AttributeTargets.Property)> _
Public Class PropertyFileExtentionAttribute
    Inherits Attribute
    ''' <summary>
    ''' Set once by the constructor and never changed afterward.
    ''' </summary>
    Private mfile_type As clsFileName.enFileType
    Public Sub New(ByVal typ As clsFileName.enFileType)
        mfile_type = typ
    End Sub
    ''' <summary>
    ''' clsFileNameEditorExt.EditValue reads this to choose the dialog's default extension and
    ''' filter.
    ''' </summary>
    Public ReadOnly Property PropertyFileExtention() As clsFileName.enFileType
        Get
            Return mfile_type
        End Get
    End Property
End Class
End Namespace
