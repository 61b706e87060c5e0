' Hides this window as soon as its Load event is raised.
Namespace FastFind
Public Class warten

    Private Sub warten_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Visible = False
    End Sub
End Class
End Namespace
