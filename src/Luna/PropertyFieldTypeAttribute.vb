Namespace Luna
''' <summary>
''' プロパティが属するフィールド種別。PropertyDisplayConverter はフィールドの Type がこの種別の
''' ときだけプロパティを表示する。(LayoutFieldType, FieldTypeAttribute, attr, TargetFieldType,
''' EnableByTypeAttribute は App.vbproj の Import 別名)
''' </summary>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=True)> _
Public Class PropertyFieldTypeAttribute
    Inherits Attribute
    Private mfield_type As clsLayoutField.enFieldType
    Public Sub New(ByVal typ As clsLayoutField.enFieldType)
        mfield_type = typ
    End Sub
    Public ReadOnly Property FieldType() As clsLayoutField.enFieldType
        Get
            Return mfield_type
        End Get
    End Property
End Class
End Namespace
