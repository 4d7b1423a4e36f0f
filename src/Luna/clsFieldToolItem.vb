' Describes one entry of a field tool page: a category header, a text, an image or a list of
' layout fields, plus the display state the grid reads. The type selects which payload is used,
' and the three-argument constructor stores the value only for Image and Fields. The preview image
' and preview bytes are kept in step through their setters, so XML carries only the byte form and
' the image is rebuilt on load. FieldsDuplicate hands out copies of the fields for dragging.
Namespace Luna
Public Class clsFieldToolItem
    Public Enum enToolItemType
        Empty = 0
        Category = 1
        Text = 10
        Image = 20
        Fields = 30
    End Enum
    Private mtype As enToolItemType = enToolItemType.Category ' 項目の種類
    Private mreadonly As Boolean = True
    ''' <summary>
    ''' When False, the grid hides the non-category rows that follow this category by giving them
    ''' zero height.
    ''' </summary>
    Private mexpand As Boolean = True
    Private mdisplayheight As Integer = 50 ' カテゴリー以外の内容表示に使用する高さ
    Private mtext As String = ""
    Private mimage As Image = Nothing
    Private mfields As List(Of clsLayoutField) = Nothing
    Private mpreview_dpi As SizeF
    Private mpreview_image As Image = Nothing
    Private mpreview_memory As Byte() = Nothing

    Public Sub New()

    End Sub
    Public Sub New(ByVal Type As enToolItemType, ByVal txt As String)
        mtype = Type
        mtext = txt
    End Sub
    ''' <summary>
    ''' TryCast leaves the payload Nothing when value has the wrong type; Category, Text and Empty
    ''' items ignore value.
    ''' </summary>
    Public Sub New(ByVal Type As enToolItemType, ByVal txt As String, ByVal value As Object)
        mtype = Type
        mtext = txt
        Select Case mtype
            Case enToolItemType.Image
                mimage = TryCast(value, Image)
            Case enToolItemType.Fields
                mfields = TryCast(value, List(Of clsLayoutField))
        End Select
    End Sub

    ''' <summary>
    ''' 項目の種類
    ''' </summary>
    Public Property Type() As enToolItemType
        Get
            Return mtype
        End Get
        Set(ByVal value As enToolItemType)
            mtype = value
        End Set
    End Property

    ''' <summary>
    ''' 読み取り専用の場合True
    ''' </summary>
    Public Property IsReadOnly() As Boolean
        Get
            Return mreadonly
        End Get
        Set(ByVal value As Boolean)
            mreadonly = value
        End Set
    End Property

    ''' <summary>
    ''' カテゴリー以外を表示するかどうか
    ''' </summary>
    Public Property Expand() As Boolean
        Get
            Return mexpand
        End Get
        Set(ByVal value As Boolean)
            mexpand = value
        End Set
    End Property

    Public Property DisplayHeight() As Integer
        Get
            Return mdisplayheight
        End Get
        Set(ByVal value As Integer)
            mdisplayheight = value
        End Set
    End Property

    Public Property Text() As String
        Get
            Return mtext
        End Get
        Set(ByVal value As String)
            mtext = value
        End Set
    End Property

    ''' <summary>
    ''' Not written to XML, so an Image item's picture is not kept by SavePage.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property Image() As Image
        Get
            Return mimage
        End Get
        Set(ByVal value As Image)
            mimage = value
        End Set
    End Property

    <Xml.Serialization.XmlArrayItemAttribute(GetType(clsLayoutField))> _
    Public Property Fields() As List(Of clsLayoutField)
        Get
            Return mfields
        End Get
        Set(ByVal value As List(Of clsLayoutField))
            mfields = value
        End Set
    End Property

    ''' <summary>
    ''' The grid applies this resolution to the drag bitmap only when both width and height are
    ''' above zero.
    ''' </summary>
    Public Property PreviewImageDPI() As SizeF
        Get
            Return mpreview_dpi
        End Get
        Set(ByVal value As SizeF)
            mpreview_dpi = value
        End Set
    End Property

    ''' <summary>
    ''' Setting it also refreshes PreviewMemory through ImageToByte; XML skips this property and
    ''' carries PreviewMemory instead.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property PreviewImage() As Image
        Get
            Return mpreview_image
        End Get
        Set(ByVal value As Image)
            ' imageをmemoryに変換する
            mpreview_image = value
            mpreview_memory = ImageToByte(mpreview_image)
        End Set
    End Property
    Public Property PreviewMemory() As Byte()
        Get
            Return mpreview_memory
        End Get
        Set(ByVal value As Byte())
            ' memoryをimageに変換する
            mpreview_memory = value
            ' During deserialization this setter receives the stored bytes, which rebuilds
            ' PreviewImage.
            mpreview_image = ImageFromByte(mpreview_memory)
        End Set
    End Property

    ''' <summary>
    ''' Fieldsをコピーして返す
    ''' </summary>
    Public Function FieldsDuplicate() As List(Of clsLayoutField)
        Dim rec As New List(Of clsLayoutField)
        ' Each field is copied with Duplicate, so the caller can change the result without
        ' touching this item's fields; mfields must be set.
        For Each fld As clsLayoutField In mfields
            rec.Add(fld.Duplicate())
        Next
        Return rec
    End Function

End Class
End Namespace
