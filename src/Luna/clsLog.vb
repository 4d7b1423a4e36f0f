' Declares an empty class with no members inside the Luna namespace.
Namespace Luna
Public Class clsLog

End Class
End Namespace
