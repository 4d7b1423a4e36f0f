' Attaches localised display names to enum members and converts between those names and enum
' values. EnumDisplayNameAttribute stores raw text and runs it through clsMessage.Text each time
' it is asked, so the shown text is looked up at each call. Its shared helpers read the attribute
' through reflection for one value or for every value, and EnumDisplayNameConverter, applied with
' TypeConverter, uses the same attribute for display in both directions.
Imports System.Reflection
Imports System.ComponentModel

Namespace Luna
#If 1 Then

<AttributeUsage(AttributeTargets.All)> _
Public Class EnumDisplayNameAttribute
  Inherits Attribute
  ''' <summary>
  ''' Raw text given in the attribute; when it is Nothing, GetName returns Nothing without a lookup.
  ''' </summary>
  Private myEnumDisplayName As String
  Public Sub New(ByVal name As String)
    myEnumDisplayName = name
  End Sub
  Public Overridable ReadOnly Property Name() As String
    Get
      Return GetName()
    End Get
  End Property
  Public Overridable Function GetName() As String
    Dim nm As String = myEnumDisplayName
    If nm IsNot Nothing Then
      nm = clsMessage.Text(nm)
    End If
    Return nm
  End Function

  ''' <summary>
  ''' Resolves the member name from the integer, then its field, then the attribute; a member
  ''' without the attribute gives an empty string.
  ''' </summary>
  Public Shared Function GetDisplayName(ByVal typ As Type, ByVal en As Integer) As String
    Dim enname As String = [Enum].GetName(typ, en)
    Dim fi As FieldInfo = typ.GetField(enname)
    Dim attrs As Attribute = Attribute.GetCustomAttribute(fi, GetType(EnumDisplayNameAttribute))
    Dim attr As EnumDisplayNameAttribute = TryCast(attrs, EnumDisplayNameAttribute)
    Return If(attr Is Nothing, "", attr.GetName())
  End Function

  Public Shared Function GetDisplayNames(ByVal typ As Type) As String()
    Dim buf As New List(Of String)
    ' Enum.GetValues orders members by value, and a member without the attribute still adds "", so
    ' each index lines up with that value order.
    For Each en As Object In [Enum].GetValues(typ)
      Dim enname As String = [Enum].GetName(typ, en)
      Dim fi As FieldInfo = typ.GetField(enname)
      Dim attrs As Attribute = Attribute.GetCustomAttribute(fi, GetType(EnumDisplayNameAttribute))
      Dim attr As EnumDisplayNameAttribute = TryCast(attrs, EnumDisplayNameAttribute)
      Dim dispname As String = If(attr Is Nothing, "", attr.GetName())
      buf.Add(dispname)
    Next
    Return buf.ToArray
  End Function
End Class

Public Class EnumDisplayNameConverter
  Inherits EnumConverter
  ''' <summary>
  ''' Constructs a new converter for the specified enum.
  ''' </summary>
  Public Sub New(ByVal typ As Type)
    MyBase.New(typ)
  End Sub

  ''' <summary>
  ''' Converts from the specified display name back to its enum member.
  ''' </summary>
  Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
      ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
    Dim s As String = TryCast(value, String)
    If s IsNot Nothing Then
      ' Compares the incoming text with each member's display name and returns the first matching
      ' value; text that matches none is handed to EnumConverter, which accepts member names.
      For Each fi As System.Reflection.FieldInfo In EnumType.GetFields()
        Dim attr As String = get_display_name(fi, culture)
        If attr = s Then
          Return fi.GetValue(Nothing)
        End If
      Next
    End If
    Return MyBase.ConvertFrom(context, culture, value)
  End Function

  ''' <summary>
  ''' Returns the display name for the specified enum constant.
  ''' </summary>
  Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
      ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
    If destinationType Is GetType(System.String) Then
      ' Any exception while resolving the name is swallowed and, like a value with no member name
      ' or no attribute, falls back to the base conversion.
      Try
        Dim nm As String = [Enum].GetName(EnumType, value)
        If nm IsNot Nothing Then
          Dim fi As System.Reflection.FieldInfo = EnumType.GetField(nm)
          Dim attr As String = get_display_name(fi, culture)
          If Not attr Is Nothing Then
            Return attr
          End If
        End If
      Catch ex As Exception
      End Try
    End If
    Return MyBase.ConvertTo(context, culture, value, destinationType)
  End Function

  ''' <summary>
  ''' Reads the attribute the same way GetDisplayName does, returning Nothing for a missing field or
  ''' attribute so that callers can fall back.
  ''' </summary>
  Private Function get_display_name(ByVal field As System.Reflection.FieldInfo, ByVal culture As System.Globalization.CultureInfo) As String
    If field Is Nothing Then
      Return Nothing
    End If
    Dim att As System.Attribute = System.Attribute.GetCustomAttribute(field, GetType(EnumDisplayNameAttribute))
    Dim attr As EnumDisplayNameAttribute = TryCast(att, EnumDisplayNameAttribute)
    Return If(attr Is Nothing, Nothing, attr.GetName())
  End Function
End Class

#End If
End Namespace
