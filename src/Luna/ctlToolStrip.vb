' A tool strip that adds a right-aligned drop-down button whose menu lists each non-separator item
' with a check box, so the user can show or hide items. The menu is built on the first
' LayoutCompleted outside design mode that finds items and an empty menu, and each menu item keeps
' its tool item in Tag. Opening the menu resyncs checks from each item's Available, toggling a
' check sets Available, and item clicks do not close the menu. Other closes restore AutoSize and
' re-show the button, which hides itself on opening.
Option Explicit On 
Option Strict On

Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel


Namespace Luna
Public Class ctlToolStrip
  Inherits ToolStrip

#Region "プロパティ"
  <DefaultValue("ボタンの表示・非表示"), _
 Category("acs拡張"), _
 Description("表示項目の選択ドロップダウンに表示するテキスト")> _
  Public Property DropDowmText() As String
    Get
      Return Me.btndrop.Text
    End Get
    Set(ByVal Value As String)
      Me.btndrop.Text = Value
    End Set
  End Property

  ''' <summary>
  ''' Reads always return True and assignments are ignored.
  ''' </summary>
  <Description("ツールアイテムの縦表示"), Category("acs拡張")> _
  Public Property TextAtVertical() As Boolean
    Get
      Return True
    End Get
    Set(ByVal value As Boolean)
      
    End Set
  End Property
#End Region

#Region "トグルボタン"

  ''' <summary>
  ''' btndrop and ctxmenu are created with the strip and shared by all handlers below; ctxmenu is
  ''' the button's drop-down.
  ''' </summary>
  Private btndrop As New System.Windows.Forms.ToolStripDropDownButton
  Private ctxmenu As New System.Windows.Forms.ContextMenuStrip

  Sub New()
    MyBase.New()

    With Me.ctxmenu
      .ShowCheckMargin = True
      .ShowImageMargin = True
      .Opacity = 0.9

      .LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Table
      AddHandler .Opening, New CancelEventHandler(AddressOf Me.ContextMenuStrip_Opening)
      AddHandler .Closing, New ToolStripDropDownClosingEventHandler(AddressOf Me.ContextMenuStrip_Closing)
    End With

    With Me.btndrop
      .DisplayStyle = ToolStripItemDisplayStyle.Text
      .Alignment = Windows.Forms.ToolStripItemAlignment.Right
      ' Overflow Always keeps the button in the overflow area rather than on the strip itself.
      .Overflow = ToolStripItemOverflow.Always
      .DropDown = Me.ctxmenu
      .Text = "ボタンの表示・非表示"
      AddHandler .DropDownOpened, AddressOf Me.ctlToolStripDropDown_Open
    End With

    Me.MinimumSize = New Size(1, 1)
  End Sub


  Private Sub ctlToolStripDropDown_Open(ByVal sender As Object, ByVal e As System.EventArgs)
    Dim x As System.Windows.Forms.ToolStripDropDownButton
    x = CType(sender, System.Windows.Forms.ToolStripDropDownButton)
    x.Available = False


  End Sub

  Private Sub ContextMenuStrip_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
    Dim x As System.Windows.Forms.ContextMenuStrip = CType(sender, ContextMenuStrip)

    Dim xMenuItem As System.Windows.Forms.ToolStripMenuItem
    Dim xItem As ToolStripItem
    ' Each entry is a ToolStripMenuItem whose Tag holds its tool item, as built in
    ' LayoutCompleted.
    For Each xMenuItem In x.Items
      xItem = CType(xMenuItem.Tag, ToolStripItem)
      xMenuItem.Checked = xItem.Available
    Next

  End Sub

  Private Sub ContextMenuStrip_Closing(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripDropDownClosingEventArgs)
    ' Closes caused by clicking an item are cancelled, so several items can be toggled in one
    ' opening.
    Select Case e.CloseReason
      Case Windows.Forms.ToolStripDropDownCloseReason.ItemClicked
        e.Cancel = True

      Case Else
        Me.AutoSize = True
        Me.btndrop.Available = True

    End Select
  End Sub

  Private Sub ctlToolStrip_MenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    Dim mes As System.Windows.Forms.ToolStripMenuItem = CType(sender, ToolStripMenuItem)

    Dim tsi As ToolStripItem = CType(mes.Tag, ToolStripItem)
    ' This runs on CheckStateChanged, so it also fires when ContextMenuStrip_Opening resyncs
    ' Checked, writing back the same Available value.
    tsi.Available = mes.CheckState = Windows.Forms.CheckState.Checked

  End Sub

  Private Sub ctlToolStrop_LayoutCompleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LayoutCompleted
    If Me.DesignMode Then Exit Sub
    ' The empty-menu test limits the build to one pass; items added to the strip later get no menu
    ' entry.
    If Me.Items.Count > 0 AndAlso Me.ctxmenu.Items.Count = 0 Then
      Dim xItem As ToolStripItem
      Dim xMenuItem As ToolStripMenuItem
      For Each xItem In Me.Items
        If TypeOf xItem Is ToolStripSeparator Then Continue For 'セパレータの場合スキップ

        xMenuItem = New ToolStripMenuItem

        With xMenuItem
          .Tag = xItem
          .Name = xItem.Name & "_Select"
          .CheckOnClick = True
          .DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
          .Checked = xItem.Available
          .Image = xItem.Image
          .Text = xItem.Text
          AddHandler .CheckStateChanged, AddressOf Me.ctlToolStrip_MenuItem_Click
        End With

        Me.ctxmenu.Items.Add(xMenuItem)
      Next

      Me.ctxmenu.Name = Me.Name & "_cxtItemSelect"
      Me.btndrop.Name = Me.Name & "_btnItemSelect"
      ' btndrop is added after the loop, so it never gets a menu entry of its own.
      Me.Items.Add(Me.btndrop)
    End If

    Me.LayoutStyle = ToolStripLayoutStyle.StackWithOverflow


    If TypeOf Me.Parent Is System.Windows.Forms.ToolStripPanel Then
      With Me.btndrop
        Dim x As Windows.Forms.ToolStripPanel = CType(Me.Parent, Windows.Forms.ToolStripPanel)
        ' The menu opens downward for Top, Left and any other dock, and upward for Bottom and
        ' Right.
        Select Case x.Dock
          Case Windows.Forms.DockStyle.Top
            .DropDownDirection = Windows.Forms.ToolStripDropDownDirection.BelowRight
          Case Windows.Forms.DockStyle.Bottom
            .DropDownDirection = Windows.Forms.ToolStripDropDownDirection.AboveRight

          Case Windows.Forms.DockStyle.Left
            .DropDownDirection = Windows.Forms.ToolStripDropDownDirection.BelowRight
          Case Windows.Forms.DockStyle.Right
            .DropDownDirection = Windows.Forms.ToolStripDropDownDirection.AboveRight
          Case Else
            .DropDownDirection = Windows.Forms.ToolStripDropDownDirection.BelowRight
        End Select
      End With
    End If
  End Sub

#End Region

End Class
End Namespace
