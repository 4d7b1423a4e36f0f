' Wraps a drag-and-drop payload with a kind tag, an optional preview image and that image's
' resolution. The kind decides how the untyped payload is cast: a text cell is a String holding a
' name and a value split by a carriage return, layout fields are a List(Of clsLayoutField), image
' list items are a list of clsImageList.clsImageListItem, and a master item is a clsMasterItem.
' ToString and PreviewText turn the payload into text, and ToFields turns it into layout fields
' for a given clsLabel.
Namespace Luna
Public Class clsDragDropObject

  Public Enum enDdObject
    Undefine = -1
    CellWithName = 1
    LayoutFields = 10
    ImageListItems = 20
    MasterItem = 40
  End Enum

  Private mtype As enDdObject = enDdObject.Undefine
  Private mobject As Object = Nothing
  Private mbitmap As Bitmap = Nothing
  ''' <summary>
  ''' Captured whenever an image is assigned, so the resolution is available alongside the image;
  ''' PreviewImage resets it to SizeF.Empty when the image is cleared.
  ''' </summary>
  Private mbitmap_dpi As SizeF

  Public Sub New()

  End Sub

  Public Sub New(ByVal typ As enDdObject, ByVal obj As Object)
    mtype = typ
    mobject = obj
  End Sub

  Public Sub New(ByVal typ As enDdObject, ByVal obj As Object, ByVal bmp As Bitmap)
    Me.New(typ, obj)
    mbitmap = bmp
    If bmp IsNot Nothing Then mbitmap_dpi = New SizeF(bmp.HorizontalResolution, bmp.VerticalResolution)
  End Sub

  Public ReadOnly Property Type As enDdObject
    Get
      Return mtype
    End Get
  End Property

  Public Property PreviewImage As Image
    Get
      Return mbitmap
    End Get
    Set(value As Image)
      mbitmap = value
      If value IsNot Nothing Then mbitmap_dpi = New SizeF(value.HorizontalResolution, value.VerticalResolution) Else mbitmap_dpi = SizeF.Empty
    End Set
  End Property

  Public ReadOnly Property PreviewImageDPI As SizeF
    Get
      Return mbitmap_dpi
    End Get
  End Property

  ''' <summary>
  ''' Kinds without a simple text form, such as layout fields and image list items, show the
  ''' placeholder "***".
  ''' </summary>
  Public Function PreviewText() As String
    Select Case mtype
      Case enDdObject.CellWithName
        Return display_string()
      Case enDdObject.MasterItem
        Return mobject.ToString
      Case Else
        Return "***"
    End Select
  End Function

  Public Overrides Function ToString() As String
    Select Case mtype
      Case enDdObject.CellWithName
        Return display_string()
      Case enDdObject.MasterItem
        Return mobject.ToString
      Case enDdObject.LayoutFields
        ' Each field's ValueString goes on its own line, with line breaks added only between
        ' entries.
        Dim buf_fields As List(Of clsLayoutField) = mobject
        With New System.Text.StringBuilder
          For Each fld As clsLayoutField In buf_fields
            If .Length > 0 Then
              .AppendLine()
            End If
            .Append(fld.ValueString)
          Next
          Return .ToString
        End With
      Case Else
        Return Nothing
    End Select
  End Function

  Public Function ToFields(ByVal plabel As clsLabel) As List(Of clsLayoutField)
    Dim buf_fields As List(Of clsLayoutField) = Nothing
    Select Case mtype
      Case enDdObject.CellWithName
        Dim fld As New clsLayoutField(plabel, clsLayoutField.enFieldType.Text, 20)
        ' With fewer than two parts, the name and value are left as the clsLayoutField constructor
        ' set them; in either case the new field is placed at the origin.
        Dim strs() As String = CType(mobject, String).Split(vbCr)
        If strs.Length > 1 Then
          fld.ImportItemName = strs(0)
          fld.ValueString = strs(1)
        End If
        fld.Location = PointF.Empty
        buf_fields = New List(Of clsLayoutField)
        buf_fields.Add(fld)
      Case enDdObject.LayoutFields
        buf_fields = mobject
      Case enDdObject.ImageListItems
        Dim imgitems As List(Of clsImageList.clsImageListItem) = mobject
        buf_fields = New List(Of clsLayoutField)
        buf_fields.Add(clsImageList.clsImageListItem.ToField(plabel, imgitems))
      Case enDdObject.MasterItem
        Dim item As clsMasterItem = mobject
        buf_fields = New List(Of clsLayoutField)
        buf_fields.Add(item.ToField(plabel))
    End Select

    ' Undefine falls through the Select, so the result stays Nothing.
    Return buf_fields
  End Function

  ''' <summary>
  ''' Returns the payload directly and is meaningful only for the LayoutFields kind.
  ''' </summary>
  Public ReadOnly Property Fields As List(Of clsLayoutField)
    Get
      Return mobject
    End Get
  End Property

  ''' <summary>
  ''' Drops the first carriage-return part, which is the name, and joins the rest with CrLf.
  ''' Example: "Price" &amp; vbCr &amp; "100" gives "100".
  ''' </summary>
  Private Function display_string() As String
    With New System.Text.StringBuilder
      Dim strs() As String = CType(mobject, String).Split(vbCr)
      For i As Integer = 1 To strs.Length - 1
        If .Length > 0 Then
          .Append(vbCrLf)
        End If
        .Append(strs(i))
      Next
      Return .ToString
    End With
  End Function
End Class
End Namespace
