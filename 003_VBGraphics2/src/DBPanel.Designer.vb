Partial Class DBPanel
    Inherits System.Windows.Forms.Panel

    Private Sub InitializeComponent()

    End Sub

End Class
