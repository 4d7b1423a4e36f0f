' User control combining the colour combo box cbxColor, a clickable picture picImage and a caption
' label lblTitle. The colour is kept in m_color: setting SelectColor pushes it into the combo, and
' a committed combo selection copies the combo's colour back. Clicking the picture opens a
' ColorDialog seeded with the current colour, and an OK result is applied through SelectColor.
' Text and Image forward to the label and the picture.
Imports System.ComponentModel

Namespace Luna
Public Class ctlColorDropDown
    Private m_color As Color = Color.Black

    Public Sub New()
        ' この呼び出しは、Windows フォーム デザイナーで必要です。
        InitializeComponent()
        ' InitializeComponent() 呼び出しの後で初期化を追加します。

        AddHandler cbxColor.SelectionChangeCommitted, AddressOf cbxColor_SelectionChangeCommitted
    End Sub


    Private Sub picImage_Click(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) Handles picImage.Click

        Dim dlg As New ColorDialog
        With dlg
            .Color = Me.SelectColor
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                Me.SelectColor = .Color
            End If
        End With

    End Sub

    Private Sub cbxColor_SelectionChangeCommitted(ByVal sender As System.Object, _
                                                  ByVal e As System.EventArgs)
        Dim cbx As ctlColorComboBox = CType(sender, ctlColorComboBox)
        ' The combo's own SelectionChangeCommitted handler is wired when the combo is created,
        ' before this one, so its SelectColor already holds the newly chosen colour.
        m_color = cbx.SelectColor
    End Sub

    <Category("acs拡張"),
    Description("色の選択"),
    DefaultValue(GetType(Color), "Black")>
    Public Property SelectColor() As Color
        Get
            Return m_color
        End Get
        Set(ByVal value As Color)
            m_color = value
            cbxColor.SelectColor = m_color
        End Set
    End Property

    <Category("acs拡張"),
    Description("アイコン表示")>
    Public Property Image() As Image
        Get
            Return Me.picImage.Image
        End Get
        Set(ByVal value As Image)
            Me.picImage.Image = value
        End Set
    End Property


    Public Overrides Property Text() As String
        Get
            Return lblTitle.Text
        End Get
        Set(ByVal value As String)
            lblTitle.Text = value
        End Set
    End Property

End Class
End Namespace 'Lunaで分ける
