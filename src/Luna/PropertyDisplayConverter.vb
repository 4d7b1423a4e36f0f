Imports System.ComponentModel

Namespace Luna
''' <summary>
''' プロパティグリッド用の展開コンバータ。プロパティを PropertySortOrder の順に返し (表示名は
''' PropertyDisplayNameAttribute)、clsLayoutField では現在の Type に属するプロパティだけを返す。
''' </summary>
Public Class PropertyDisplayConverter
    Inherits ExpandableObjectConverter

    Public Overrides Function GetProperties(ByVal context As ITypeDescriptorContext, ByVal value As Object, _
                                            ByVal attributes() As Attribute) As PropertyDescriptorCollection
        ' TryCast yields Nothing when the value is not a clsLayoutField, and then no property is
        ' filtered out.
        Dim fld As clsLayoutField = TryCast(value, clsLayoutField)
        Dim props As New List(Of PropertyDescriptor)
        For Each pd As PropertyDescriptor In TypeDescriptor.GetProperties(value, attributes)
            ' For example, a property marked for Text and Barcode is kept when fld.Type is Barcode
            ' and dropped when it is Image.
            If fld Is Nothing OrElse is_field_type(pd, fld.Type) Then
                props.Add(pd)
            End If
        Next
        ' OrderBy は安定ソートなので、同じ順位のものは元の順のまま
        Return New PropertyDescriptorCollection(props.OrderBy(Function(pd) sort_order(pd)).ToArray)
    End Function

    ''' <summary>
    ''' 種別属性のないプロパティは全種別で表示する
    ''' </summary>
    Private Shared Function is_field_type(ByVal pd As PropertyDescriptor, ByVal typ As clsLayoutField.enFieldType) As Boolean
        ' found records whether any field-type attribute was seen. A property with none returns
        ' True, while one whose attributes all name other types returns False.
        Dim found As Boolean = False
        For Each att As Attribute In pd.Attributes
            Dim ft As PropertyFieldTypeAttribute = TryCast(att, PropertyFieldTypeAttribute)
            If ft IsNot Nothing Then
                If ft.FieldType = typ Then Return True
                found = True
            End If
        Next
        Return Not found
    End Function

    Private Shared Function sort_order(ByVal pd As PropertyDescriptor) As Integer
        ' The attribute has no parameterless constructor, so the lookup returns Nothing when it is
        ' absent and the order falls back to 0. Negative orders therefore sort ahead of unmarked
        ' properties.
        Dim att As PropertySortOrderAttribute = TryCast(pd.Attributes(GetType(PropertySortOrderAttribute)), PropertySortOrderAttribute)
        Return If(att Is Nothing, 0, att.SortOrder)
    End Function
End Class
End Namespace
