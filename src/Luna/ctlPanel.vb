' A panel that can be hidden at once or by shrinking its width step by step on a timer, and
' re-docked left or right from its own buttons. PanelShow drives visibility: with ShowAnimation
' off it just sets Visible, and with it on, hiding saves the width in morg_width, suspends layout
' and starts timerSlide. Each tick then shrinks the panel by 32 until it hides, restores the width
' and resumes layout. Text is stored on lblCustomPanel, and the layout handler keeps tsCustomPanel
' in front while the panel is marked shown.
Option Explicit On
Option Strict On

Namespace Luna

  Public Class ctlPanel

#Region "共通"

    'フォームが Windows フォーム デザイナをサポートするために必要です。
    Public Sub New()
      MyBase.New()

      'この呼び出しは、Windows フォーム デザイナで必要です。
      InitializeComponent()

    End Sub

    ''' <summary>
    ''' The caption lives on lblCustomPanel, so reading Text never returns the control's own base
    ''' text.
    ''' </summary>
    Public Overrides Property Text() As String
      Get
        Return lblCustomPanel.Text
      End Get
      Set(ByVal value As String)
        lblCustomPanel.Text = value
      End Set
    End Property


#End Region

#Region "PanelShow"
    ''' <summary>
    ''' With animation on, this flag changes at the start of a slide, so Visible lags behind it
    ''' until the last tick.
    ''' </summary>
    Dim mpanel_show As Boolean = True
    Dim mpanel_animation As Boolean = False

    <System.ComponentModel.Category("ACS拡張")> _
    Public Property PanelShow() As Boolean
      Get
        Return mpanel_show
      End Get

      Set(ByVal Value As Boolean)
        ' Only a real change acts, so setting the same value twice does not restart the timer or
        ' re-save the width.
        If mpanel_show <> Value Then
          mpanel_show = Value
          If mpanel_animation Then
            If mpanel_show = True Then
              ' A hide slide still running is stopped and the saved width put back, undoing the
              ' partial shrink before showing.
              If timerSlide.Enabled Then
                timerSlide.Enabled = False
                Me.Width = morg_width
              End If
              morg_width = Me.Width
              Me.Visible = True
              Me.ResumeLayout()
            Else
              Me.SuspendLayout()
              ' The width is saved so the tick can restore it after hiding; e.g. 200 goes 168,
              ' 136, 104, 72, 40, 8, then the panel hides and returns to 200.
              morg_width = Me.Width
              timerSlide.Enabled = True

            End If
          Else
            Me.Visible = mpanel_show
          End If
        End If
      End Set
    End Property
#End Region

#Region "ToolStripShow"

    <System.ComponentModel.Category("ACS拡張")> _
    Public Property ToolstripShow() As Boolean
      Get
        Return tsCustomPanel.Visible
      End Get

      Set(ByVal Value As Boolean)
        tsCustomPanel.Visible = Value
      End Set
    End Property

#End Region

#Region "PanelShowAnimation"

    <System.ComponentModel.Category("ACS拡張")> _
    Public Property ShowAnimation() As Boolean
      Get
        Return mpanel_animation
      End Get

      Set(ByVal Value As Boolean)
        mpanel_animation = Value

      End Set
    End Property
#End Region

#Region "Panelドック左"

    Private Sub btnCustomPanelLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCustomPanelLeft.Click
      Me.Dock = DockStyle.Left
    End Sub

#End Region

#Region "Panelドック右"

    Private Sub btnCustomPanelRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCustomPanelRight.Click
      Me.Dock = DockStyle.Right
    End Sub

#End Region

#Region "Panel非表示"

    ''' <summary>
    ''' Going through PanelShow lets the hide button respect the ShowAnimation setting.
    ''' </summary>
    Private Sub btnCustomPanelHide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCustomPanelHide.Click
      PanelShow = False
    End Sub

#End Region

#Region "timerSlide"

    Private morg_width As Integer

    Private Sub timerSlide_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerSlide.Tick
      With Me
        ' Widths of 32 or less end the slide instead of going to zero or below.
        If .Width > 32 Then
          .Width = .Width - 32
        Else
          .Hide()
          .Width = morg_width
          .ResumeLayout()
          ' The timer is reached through sender and stopped, so ticks end once the panel is
          ' hidden.
          CType(sender, System.Windows.Forms.Timer).Enabled = False
        End If
      End With

    End Sub

#End Region

#Region "Panelコントロール最前面"

    ''' <summary>
    ''' Each added control moves to the top of the z-order, which also sets the order in which
    ''' docked children are laid out.
    ''' </summary>
    Private Sub ctlPanel_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
      e.Control.BringToFront()
    End Sub

#End Region

#Region "ToolStrip最前面"

    ''' <summary>
    ''' While the panel is marked shown, every layout pass forces tsCustomPanel visible and in
    ''' front, so a False set through ToolstripShow lasts only until the next layout.
    ''' </summary>
    Private Sub ctlPanel_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles Me.Layout
      With Me.tsCustomPanel
        If Me.mpanel_show = True Then
          .Visible = True
          .BringToFront()
        End If
      End With
    End Sub
#End Region

  End Class

End Namespace
