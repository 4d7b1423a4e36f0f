Namespace Luna
Public Class ctlPropertyGrid_test
    Inherits PropertyGrid

  Public WriteOnly Property SelectedObjectUpdate() As Object
    Set(ByVal Value As Object)

      ' For the same object, raising the change event makes the grid reload its values.
      If Me.SelectedObject Is Value Then
        Me.OnSelectedObjectsChanged(New EventArgs)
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
