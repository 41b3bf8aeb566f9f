' Stand-in for ComponentOne's C1SuperLabel, which is not served: a plain Label.
Namespace C1.Win.C1SuperTooltip
    Public Class C1SuperLabel
        Inherits System.Windows.Forms.Label
    End Class
End Namespace
