' Owner-drawn drop-down combo box whose items are Color values painted as swatches. Entering the
' control refills the list from clsColor according to ColorListType, or with all colours while
' Shift is held, and reselects the current colour. SelectColor stores a colour and adds it to the
' list if it is absent, and a committed user selection updates the stored colour.
Imports System.ComponentModel

Namespace Luna
Public Class ctlColorComboBox
    Inherits ComboBox

    Private mcolor As Color = Color.Black
    Private mlisttype As enColorListType = enColorListType.ALL

    Public Enum enColorListType As Integer
        [ALL]
        Major
    End Enum

    Public Sub New()
        MyBase.New()
        If Me.DesignMode Then Exit Sub
        Me.DropDownStyle = ComboBoxStyle.DropDownList
        Me.DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed

        ' DrawItem paints every item, so every item must be a Color or the cast in draw_color_list
        ' fails.
        AddHandler DrawItem, AddressOf draw_color_list

    End Sub

    '選択したアイテムを返す
    <Category("acs拡張"),
    Description("色の選択"),
    DefaultValue(GetType(Color), "Black")>
    Public Property SelectColor() As Color
        Get
            Return mcolor
        End Get
        Set(ByVal value As Color)
            mcolor = value
            Dim c As New clsColor
            c.AddColorItem(value)
            ' A colour not in the current list is appended so it can be selected. At design time
            ' it is not added, idx stays -1, and nothing is selected.
            Dim idx As Integer = Me.Items.IndexOf(value)
            If idx < 0 AndAlso Me.DesignMode = False Then
                Me.Items.Add(value)
                idx = Me.Items.IndexOf(value)
            End If
            Me.SelectedIndex = idx
        End Set
    End Property

    '読み込み一覧
    <Category("acs拡張"),
    Description("一覧の選択"),
    DefaultValue(GetType(enColorListType), "ALL")>
    Public Property ColorListType() As enColorListType
        Get
            Return mlisttype
        End Get
        Set(ByVal value As enColorListType)
            mlisttype = value
        End Set
    End Property

    '纏まりのあるアイテムを登録
    Private Sub ctlColorComboBox_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Enter
        Dim c As New clsColor
        Dim item_t As enColorListType = mlisttype

        ' The list is rebuilt on every Enter, so colours added through SelectColor disappear
        ' unless clsColor returns them. If mcolor is not in the new list, SelectedIndex becomes
        ' -1.
        Me.Items.Clear()

        'shiftキーが押されているときはすべて
        If My.Computer.Keyboard.ShiftKeyDown Then item_t = enColorListType.ALL

        Select Case item_t
            Case enColorListType.ALL
                Me.Items.AddRange(c.GetColorAll)
            Case enColorListType.Major
                Me.Items.AddRange(c.GetColorMajor)
        End Select

        Me.SelectedIndex = Me.Items.IndexOf(mcolor)
    End Sub

    Private Sub ctlColorComboBox_SelectionChangeCommitted(ByVal sender As System.Object, _
                                                          ByVal e As System.EventArgs) _
                                                               Handles Me.SelectionChangeCommitted
        Dim c As Color = Color.Black
        ' The Finally stores the result even if the cast throws; in that case Black is recorded
        ' before the exception propagates.
        Try
            c = CType(Me.SelectedItem, Color)
        Finally
            mcolor = c
        End Try
    End Sub

    Private Sub draw_color_list(ByVal sender As Object, ByVal e As DrawItemEventArgs)
        If e.Index = -1 Then Exit Sub

        Dim box As ComboBox = CType(sender, ComboBox)
        Dim col As Color = CType(box.Items(e.Index), Color)
        Dim brush As New SolidBrush(col)
        Dim g As Graphics = e.Graphics
        Dim rect As Rectangle = e.Bounds

        ' The 1 px inset keeps adjacent swatches visually separate. Transparent is shown below as
        ' a white box with a black X.
        rect.Inflate(-1, -1)
        With g
            If col.Name = "Transparent" Then
                .FillRectangle(Brushes.White, rect)
                .DrawRectangle(Pens.Black, rect)
                .DrawLine(Pens.Black, rect.Left, rect.Top, rect.Right, rect.Bottom)
                .DrawLine(Pens.Black, rect.Left, rect.Bottom, rect.Right, rect.Top)
            Else
                .FillRectangle(brush, rect)
            End If
        End With

        brush.Dispose()
    End Sub

End Class
End Namespace 'Lunaで分ける
