' Holds a serializable list of named label data items, each with an enable flag, a face index or
' face name, a field reference, a maximum length and text. Items hands out the list itself, so
' every caller shares one list and may swap it for another.
Option Strict On

Namespace Luna
<Serializable(), System.ComponentModel.DefaultProperty("Items")> _
<System.ComponentModel.TypeConverter(GetType(PropertyDisplayConverter))> _
Public Class clsLabelData
    Private m_data_items As New List(Of clsLabelDataItem)
    ''' <summary>
    ''' Marked NonSerialized, so this flag is not written out when the object is serialized.
    ''' </summary>
    <NonSerialized()> _
    Private mupdate As Boolean = False

    <Serializable(), System.ComponentModel.DefaultProperty("Text")> _
    <System.ComponentModel.TypeConverter(GetType(PropertyDisplayConverter))> _
    Public Class clsLabelDataItem
        Public Property Name() As String = ""
        Public Property Enable() As Boolean = True
        Public Property FaceIndex() As Integer = -1
        Public Property FaceName() As String = ""
        Public Property FieldReference() As String = ""
        Public Property MaxLength() As Integer = 0
        Public Property Text() As String = ""
    End Class

    Public Property Items() As List(Of clsLabelDataItem)
        Get
            Return m_data_items
        End Get
        Set(ByVal value As List(Of clsLabelDataItem))
            m_data_items = value
        End Set
    End Property
    Public Sub MakeInitialData(ByVal typ As Integer, ByVal label As clsLabel)
    End Sub
    Public Sub MapData(ByVal label As clsLabel)
    End Sub
End Class
End Namespace
