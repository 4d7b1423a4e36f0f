Imports System.ComponentModel

Namespace Luna
''' <summary>
''' フォント名プロパティの候補 (インストール済みフォント)。一覧にない名前も入力できる。
''' </summary>
Public Class clsFontNameConverter
    Inherits StringConverter
    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Installed fonts are enumerated again on every call, and the names are copied into an array
    ''' before the collection is disposed, so the list stays valid afterwards.
    ''' </summary>
    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        Using fonts As New Drawing.Text.InstalledFontCollection
            Return New StandardValuesCollection(fonts.Families.Select(Function(f) f.Name).ToArray)
        End Using
    End Function
End Class
End Namespace
