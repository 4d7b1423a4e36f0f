' Stand-in for C1.Win.C1Ribbon.RibbonControlHost: hosts a control on a ToolStrip.
Namespace C1.Win.C1Ribbon
    Public Class RibbonControlHost
        Inherits System.Windows.Forms.ToolStripControlHost
        Public Sub New(ByVal c As Control)
            MyBase.New(c)
        End Sub
    End Class
End Namespace
