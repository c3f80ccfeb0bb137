''' <summary>
''' The modal message that Hardware.EmitFailure shows: the caption is the form's Text, and OK, its
''' accept button, closes it.
''' </summary>
Public Class frmMessageBox

#Region "Properties"

    Public Property Message As String
        Get
            Return lblMessage.Text
        End Get
        Set(value As String)
            lblMessage.Text = value
        End Set
    End Property

#End Region

End Class
