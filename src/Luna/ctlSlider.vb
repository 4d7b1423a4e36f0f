' Hosts a TrackBar on a C1 ribbon as a 0 to 100 slider starting at 100. The trackbar's
' ValueChanged is forwarded as this control's ValueChanged, with the trackbar as sender, unless
' EventEnable is False.
Namespace Luna
Public Class ctlSlider
  Inherits C1.Win.C1Ribbon.RibbonControlHost

  Private mtrackbar As TrackBar

#Region " スライダバー"

  Public Sub New()
    MyBase.New(New TrackBar())

    ' The host's Control is the TrackBar given to MyBase.New, so this cast holds.
    mtrackbar = CType(Me.Control, TrackBar)
    With mtrackbar
      .AutoSize = False
      .TickStyle = TickStyle.None
      .Height = 24
      .Width = 80
      .Maximum = 100
      .Minimum = 0
      .Value = 100
      .LargeChange = 20
      .SmallChange = 5
    End With
    AddHandler Me.mtrackbar.ValueChanged, AddressOf TrackBar_ValueChanged

  End Sub

  Public Property TrackBar() As TrackBar
    Get
      Return mtrackbar
    End Get
    Set(ByVal Value As TrackBar)
      mtrackbar = Value
    End Set
  End Property

 

  Public Event ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
 ''' <summary>
 ''' Setting EventEnable to False around a change made in code moves the slider without raising
 ''' ValueChanged.
 ''' </summary>
 Dim meventenable As Boolean = True
  Public Property EventEnable() As Boolean
    Get
      Return meventenable
    End Get
    Set(ByVal Value As Boolean)
      meventenable = Value
    End Set
  End Property
  Private Sub TrackBar_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
    If meventenable = True Then
      RaiseEvent ValueChanged(Me.mtrackbar, e)
    End If
  End Sub

#End Region

End Class
End Namespace
