' Hosts a ctlColorDropDown on a ToolStrip and passes its text, icon image and selected color
' through to that hosted control.
Imports System.ComponentModel
Imports System.Windows.Forms.Design

Namespace Luna
'色選択のコンボボックス
<ToolStripItemDesignerAvailability(System.Windows.Forms.Design.ToolStripItemDesignerAvailability.ToolStrip)> _
Public Class ToolStripColorDropDown
    Inherits ToolStripControlHost

    Public Sub New()
        ' The hosted control comes from a shared function because MyBase.New must run first,
        ' before any instance member can be used.
        MyBase.New(CreateControlInstance())
    End Sub
    Private Shared Function CreateControlInstance() As Control
        Return New ctlColorDropDown
    End Function
    Public Overrides Property Text() As String
        Get
            ' Each property casts Control back to ctlColorDropDown, which holds because the
            ' constructor supplies that type.
            Return CType(Control, ctlColorDropDown).Text
        End Get
        Set(ByVal value As String)
            CType(Control, ctlColorDropDown).Text = value
        End Set
    End Property
    <Category("acs拡張")> _
    <Description("アイテムに表示するアイコンです")> _
    Public Property IconImage() As Image
        Get
            Return CType(Control, ctlColorDropDown).Image
        End Get
        Set(ByVal value As Image)
            CType(Control, ctlColorDropDown).Image = value
        End Set
    End Property
    ''' <summary>
    ''' The default of Black only makes the designer skip serializing that value; it does not set
    ''' the initial color.
    ''' </summary>
    <Category("acs拡張")> _
    <Description("色の選択")> _
    <DefaultValue(GetType(Color), "Black")> _
    Public Property SelectColor() As Color
        Get
            Return CType(Control, ctlColorDropDown).SelectColor
        End Get
        Set(ByVal value As Color)
            CType(Control, ctlColorDropDown).SelectColor = value
        End Set
    End Property
End Class


End Namespace
