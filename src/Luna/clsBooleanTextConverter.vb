Imports System.ComponentModel

Namespace Luna
''' <summary>
''' Boolean とプロパティの BooleanTextAttribute の文字列を相互に変換する。属性がなければ基本の変換。
''' </summary>
Public Class clsBooleanTextConverter
    Inherits BooleanConverter

    ''' <summary>
    ''' BooleanConverter supplies True and False as standard values, and their display goes through
    ''' this override, so a grid dropdown shows the attribute's texts.
    ''' </summary>
    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, _
                                        ByVal value As Object, ByVal destinationType As Type) As Object
        Dim att As BooleanTextAttribute = get_text(context)
        ' Without the attribute, for non-String targets, or for non-Boolean values, the base
        ' conversion produces "True" or "False".
        If att IsNot Nothing AndAlso destinationType Is GetType(String) AndAlso TypeOf value Is Boolean Then
            Return If(CBool(value), att.TrueText, att.FalseText)
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, _
                                          ByVal value As Object) As Object
        Dim att As BooleanTextAttribute = get_text(context)
        ' The match is exact and case-sensitive against the current translated texts. If both
        ' texts are equal, True wins. Other strings go to the base, which accepts only True or
        ' False.
        If att IsNot Nothing AndAlso TypeOf value Is String Then
            If CStr(value) = att.TrueText Then Return True
            If CStr(value) = att.FalseText Then Return False
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Private Function get_text(ByVal context As ITypeDescriptorContext) As BooleanTextAttribute
        ' context is Nothing when the converter is used outside a property grid.
        If context Is Nothing OrElse context.PropertyDescriptor Is Nothing Then
            Return Nothing
        End If
        ' The attribute has no parameterless constructor, so a property without it gives Nothing.
        Return TryCast(context.PropertyDescriptor.Attributes(GetType(BooleanTextAttribute)), BooleanTextAttribute)
    End Function
End Class
End Namespace
