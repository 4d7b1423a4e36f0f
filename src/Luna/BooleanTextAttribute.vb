Namespace Luna
''' <summary>
''' Boolean プロパティの表示文字列 (True, False の順)。clsBooleanTextConverter が使う。
''' (PropertyBooleanText, b, clsBooleanTextConverterAttribute は App.vbproj の Import 別名)
''' </summary>
<AttributeUsage(AttributeTargets.Property)> _
Public Class BooleanTextAttribute
    Inherits Attribute
    ''' <summary>
    ''' These hold message keys, not final text. They are passed through clsMessage.Text on every
    ''' read, so the shown text follows what clsMessage returns at that moment.
    ''' </summary>
    Private mtrue_text As String
    Private mfalse_text As String
    Public Sub New(ByVal truetext As String, ByVal falsetext As String)
        mtrue_text = truetext
        mfalse_text = falsetext
    End Sub
    ''' <summary>
    ''' Uses elements 0 and 1 only. An array shorter than two throws IndexOutOfRangeException, and
    ''' any extra elements are ignored.
    ''' </summary>
    Public Sub New(ByVal texts As String())
        Me.New(texts(0), texts(1))
    End Sub
    Public ReadOnly Property TrueText() As String
        Get
            Return clsMessage.Text(mtrue_text)
        End Get
    End Property
    Public ReadOnly Property FalseText() As String
        Get
            Return clsMessage.Text(mfalse_text)
        End Get
    End Property
End Class
End Namespace
