Namespace Luna
Public Class ctlPropertyGrid_test
    Inherits PropertyGrid

  Public WriteOnly Property SelectedObjectUpdate() As Object
    Set(ByVal Value As Object)

      ' For the same object, the change event is raised and Refresh reloads the grid's values
      ' (the event alone leaves the old values shown, e.g. a field's position after a move).
      If Me.SelectedObject Is Value Then
        Me.OnSelectedObjectsChanged(New EventArgs)
        Me.Refresh()
      Else
        Me.SelectedObject = Value
      End If

    End Set
  End Property


  Public Sub SetVscroll(ByVal flg As Boolean)
    Me.VScroll = flg
  End Sub

End Class
End Namespace
