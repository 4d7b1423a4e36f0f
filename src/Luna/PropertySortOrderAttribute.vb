Namespace Luna
''' <summary>
''' PropertyDisplayConverter での表示順。指定のないプロパティは 0。
''' </summary>
<AttributeUsage(AttributeTargets.Property)> _
Public Class PropertySortOrderAttribute
    Inherits Attribute
    ''' <summary>
    ''' Any Integer is allowed, including negatives. Lower values come first, and equal values keep
    ''' the order in which reflection returned them.
    ''' </summary>
    Private msort_order As Integer
    Public Sub New(ByVal order As Integer)
        msort_order = order
    End Sub
    Public ReadOnly Property SortOrder() As Integer
        Get
            Return msort_order
        End Get
    End Property
End Class
End Namespace
