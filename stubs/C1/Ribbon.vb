' Stand-in for ComponentOne's ribbon: the RibbonButton type part 001 declares (WithEvents).
Namespace C1.Win.C1Ribbon
    Public Class RibbonButton
        Public Property Name As String
        Public Property Text As String
        Public Event Click As EventHandler
        Public Sub PerformClick()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
