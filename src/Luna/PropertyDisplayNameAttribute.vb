Imports System.ComponentModel

Namespace Luna
''' <summary>
''' プロパティの表示名。EnumDisplayNameAttribute と同じく読むたびに clsMessage.Text を通す。
''' </summary>
<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Method Or AttributeTargets.Class Or AttributeTargets.Event)> _
Public Class PropertyDisplayNameAttribute
    Inherits DisplayNameAttribute
    ''' <summary>
    ''' The stored name is a message key, not final text.
    ''' </summary>
    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub
    Public Overrides ReadOnly Property DisplayName() As String
        Get
            ' DisplayNameValue is the raw constructor string. Nothing is returned as is, without
            ' calling clsMessage.Text.
            Dim nm As String = DisplayNameValue
            If nm IsNot Nothing Then
                ' Translated on every read, so the grid shows whatever clsMessage returns at that
                ' time.
                nm = clsMessage.Text(nm)
            End If
            Return nm
        End Get
    End Property
End Class
End Namespace
