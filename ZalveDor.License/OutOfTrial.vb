''' <summary>
''' Shows the shared notice with the end-of-trial text and its buttons.
''' </summary>
Public Class OutOfTrial
    Inherits NoticeForm

    Public Sub New()
        MyBase.New()
        Me.Lb_Notice.Text = "The trial period of this product is over. Choose OK to license it."
    End Sub

End Class
