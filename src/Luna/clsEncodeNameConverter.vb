Imports System.ComponentModel

Namespace Luna
''' <summary>
''' 文字コード名プロパティの候補 (clsEncode の表示名)。
''' </summary>
Public Class clsEncodeNameConverter
    Inherits StringConverter
    ''' <summary>
    ''' Makes the property grid offer a dropdown for this property.
    ''' </summary>
    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Exclusive makes the dropdown list-only, so a name not in the list cannot be typed.
    ''' </summary>
    Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        ' The list is built on every call, so it reflects clsEncode.GetEncodingNames at that
        ' moment.
        Return New StandardValuesCollection(clsEncode.GetEncodingNames)
    End Function
End Class
End Namespace
