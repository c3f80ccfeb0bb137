Partial Class BitmapDisplay
    Inherits System.Windows.Forms.Control

    Private Sub InitializeComponent()
        SuspendLayout()
        ResumeLayout(False)
    End Sub

End Class
